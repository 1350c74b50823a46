''' <summary>
''' Checks which trace lines the encoder logs at each detail level, and that a write past
''' MaxMessageSize logs a warning and turns Detail9 on. TraceOfWrite clears the log, sets the level,
''' writes one message and returns the log text. Dispose resets the shared level to 0, as xUnit
''' disposes the instance after each test.
''' </summary>
Public Class TraceTests
    Implements IDisposable

    ''' <summary>
    ''' The default of 1000000 keeps the test message under MaxMessageSize, so no overflow warning
    ''' is expected.
    ''' </summary>
    Private Function TraceOfWrite(Level As MELRADEXEnums.LogDetailLevels, Optional MaxMessageSize As Integer = 1000000) As String
        ClearLog()
        Base.cMELRADEXLog.DetailLevel = Level
        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests", MaxMessageSize:=MaxMessageSize)
        Encoder.WriteMessage(NewMessage("hello", "JobId", Guid.NewGuid()), 65536, Buffers, 0)
        Return LogText()
    End Function

    <Theory>
    <InlineData(MELRADEXEnums.LogDetailLevels.Detail9, Nothing, "WriteMessage with BufferManager")>
    <InlineData(MELRADEXEnums.LogDetailLevels.WcfEncoderTrace, "SaveWriteStatistics AgentTotals", "MELRADEX Headers")>
    <InlineData(MELRADEXEnums.LogDetailLevels.WcfEncoderTrace Or MELRADEXEnums.LogDetailLevels.Detail9, "MELRADEX Headers: JobId=", "Message.Headers MessageId=")>
    <InlineData(MELRADEXEnums.LogDetailLevels.WcfEncoderTrace Or MELRADEXEnums.LogDetailLevels.Detail9 Or MELRADEXEnums.LogDetailLevels.Detail8, "Message.Headers MessageId=", Nothing)>
    Public Sub EachLevelAddsItsTraceLines(Level As MELRADEXEnums.LogDetailLevels, Present As String, Absent As String)
        Dim Text As String = TraceOfWrite(Level)

        If Present IsNot Nothing Then Assert.Contains(Present, Text)
        If Absent IsNot Nothing Then Assert.DoesNotContain(Absent, Text)
    End Sub

    <Fact>
    Public Sub WritePastMaxMessageSizeSwitchesDetail9On()
        Dim Text As String = TraceOfWrite(MELRADEXEnums.LogDetailLevels.WcfEncoderTrace, 100)

        ' The level is read after the write, so this shows that the encoder itself switched
        ' Detail9 on in the shared log.
        Assert.NotEqual(0, Base.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.Detail9)
        Assert.Contains("*** _Warning: MaxMessageSize=100 Exceeded", Text)
        Assert.Contains("Wrap trace of", Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.cMELRADEXLog.DetailLevel = 0
    End Sub

End Class
