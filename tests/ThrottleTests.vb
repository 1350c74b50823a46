''' <summary>
''' Checks that writes through the message encoder are delayed under byte-rate limits saved through
''' Throttle at job, endpoint or agent level, and that an acknowledged timed block gives an endpoint
''' a rate. WriteTwice and SendTimedBlock drive a MessageEncoder; each test first saves limits
''' through Throttle and afterwards measures elapsed time or reads Throttle's endpoint statistics.
''' Saved limits outlive a test, so tests use fresh job and machine ids and reset the agent limit in
''' Finally.
''' </summary>
Public Class ThrottleTests

    ''' <summary>
    ''' The same namespace is used by the Sequence header on the write and the
    ''' SequenceAcknowledgement on the read, so the two can refer to one session.
    ''' </summary>
    Private Const Rm As String = "http://schemas.xmlsoap.org/ws/2005/02/rm"

    ''' <summary>
    ''' Writes two messages of JobId to Machine; returns the milliseconds both took, and the load of
    ''' the first in FirstLoad.
    ''' </summary>
    Private Function WriteTwice(JobId As Guid, Machine As String, Optional ByRef FirstLoad As Long = 0) As Double
        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        ' FirstLoad comes from the byte count of the first written segment; the stopwatch spans
        ' both writes, so any wait caused by the first write shows up as the second is written.
        FirstLoad = Load(Encoder.WriteMessage(NewMessage("hello", "JobId", JobId, "DestMachine", Machine), 3000, Buffers, 0).Count)
        Encoder.WriteMessage(NewMessage("hello", "JobId", JobId, "DestMachine", Machine), 3000, Buffers, 0)
        Return Watch.Elapsed.TotalMilliseconds
    End Function

    <Theory>
    <InlineData("job")>
    <InlineData("endpoint")>
    <InlineData("agent")>
    Public Sub SecondWriteWaitsForTheLimit(Level As String)
        ' Fresh ids keep limits saved by other tests from matching this job or machine.
        Dim JobId As Guid = Guid.NewGuid(), Machine As String = Guid.NewGuid().ToString("N"), FirstLoad As Long
        Select Case Level
            ' Each case sets a limit of 10 at exactly one level; the agent level is saved as job
            ' info under Guid.Empty.
            Case "job" : Throttle.SaveJobInfo(JobId, "", 10, 0)
            Case "endpoint" : Throttle.SaveConnectionInfo(Machine, 10, 0)
            Case "agent" : Throttle.SaveJobInfo(Guid.Empty, "", 10, 0)
        End Select

        Try
            Dim Elapsed As Double = WriteTwice(JobId, Machine, FirstLoad)
            ' At 10 bytes/ms the first write asks for FirstLoad / 10 ms from its start, under 1500.
            Assert.InRange(FirstLoad / 10, 1, 1500)
            ' For example, a FirstLoad of 4000 bytes requires at least 400 ms across both writes.
            Assert.True(Elapsed >= FirstLoad / 10, $"{Elapsed} ms")
        Finally
            ' Only the agent limit is cleared, because the job and endpoint entries are keyed by
            ' ids no other test uses.
            Throttle.SaveJobInfo(Guid.Empty, "", 0, 0)
        End Try
    End Sub

    <Fact>
    Public Sub NoLimitNoDelay()
        ' A limit of 0 taken as one would ask for an endless wait, cut to 1500 ms.
        Assert.True(WriteTwice(Guid.NewGuid(), Guid.NewGuid().ToString("N")) < 1500)
    End Sub

    ''' <summary>
    ''' Writes a timed block of 45,000 characters with Sequence number 1 of WriteSession to
    ''' Machine, whose LimitPercentOfNet is 50 %, and reads the acknowledgement of AckSession.
    ''' </summary>
    Private Sub SendTimedBlock(Machine As String, WriteSession As String, AckSession As String)
        ' A rate of 0 with 0.5 sets the machine's LimitPercentOfNet to 50 %.
        Throttle.SaveConnectionInfo(Machine, 0, 0.5)
        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")

        Dim Sequence As String = $"<Sequence xmlns=""{Rm}""><Identifier>{WriteSession}</Identifier><MessageNumber>1</MessageNumber></Sequence>"
        ' The body is enlarged by replacing "hello" in StringBody with 45,000 "x" characters.
        Dim Bytes() As Byte = Envelope(Header("DestMachine", Machine) & Sequence, StringBody.Replace("hello", New String("x"c, 45000)))
        Dim Request As Message = Message.CreateMessage(Xml.XmlReader.Create(New IO.MemoryStream(Bytes)), Integer.MaxValue, MessageVersion.Soap12WSAddressing10)
        Encoder.WriteMessage(Request.CreateBufferedCopy(Integer.MaxValue).CreateMessage(), 65536, Buffers, 0)

        Dim Ack As String = $"<r:SequenceAcknowledgement xmlns:r=""{Rm}""><r:Identifier>{AckSession}</r:Identifier><r:AcknowledgementRange Lower=""1"" Upper=""1""/></r:SequenceAcknowledgement>"
        ' The acknowledgement carries SourceMachine set to the same machine, so it refers to the
        ' endpoint that was written to; its Identifier must match the written Sequence for a rate
        ' to be set.
        Encoder.ReadMessage(Segment(Envelope(Header("SourceMachine", Machine) & Ack)), Buffers, Encoder.ContentType)
    End Sub

    <Fact>
    Public Sub AcknowledgedTimedBlockGivesTheEndpointARate()
        Dim Machine As String = Guid.NewGuid().ToString("N"), Current, Max As Double
        ClearLog()
        ' Detail7 together with WcfEncoderTrace is needed for the "TimedBlock New MaxKbps=" line
        ' to reach the log.
        Base.cMELRADEXLog.DetailLevel = MELRADEXEnums.LogDetailLevels.Detail7 Or MELRADEXEnums.LogDetailLevels.WcfEncoderTrace
        Try
            SendTimedBlock(Machine, "urn:uuid:1", "urn:uuid:1")
        Finally
            Base.cMELRADEXLog.DetailLevel = 0
        End Try
        Assert.Contains("TimedBlock New MaxKbps=", LogText())

        Throttle.StatisticsForEndpoint(Machine, Current, Max)
        Assert.True(Max > 0)

        Throttle.InitializePerformanceCounters()
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        ' Current may still be 0 right after the counters are initialized, so it is polled every
        ' 20 ms for up to 3000 ms.
        While Current = 0 AndAlso Watch.ElapsedMilliseconds < 3000
            Threading.Thread.Sleep(20)
            Throttle.StatisticsForEndpoint(Machine, Current, Max)
        End While
        Assert.True(Current > 0)
    End Sub

    <Fact>
    Public Sub AcknowledgementOfAnotherSessionGivesNoRate()
        Dim Machine As String = Guid.NewGuid().ToString("N"), Current, Max As Double
        ' The acknowledgement names session 2 while the block was sent in session 1, so Max must
        ' stay 0.
        SendTimedBlock(Machine, "urn:uuid:1", "urn:uuid:2")

        Throttle.StatisticsForEndpoint(Machine, Current, Max)
        Assert.Equal(0.0, Max)
    End Sub

End Class
