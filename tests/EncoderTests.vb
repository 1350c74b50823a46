''' <summary>
''' Exercises the counting encoder as a wrapper around an inner encoder. A message must come back
''' through it unchanged with both directions counted. A streamed write must be counted against the
''' host taken from the address. An inner failure must be logged and rethrown on every path, and a
''' failed buffered write must be tried once more.
''' </summary>
Public Class EncoderTests

    <Fact>
    Public Sub MessagePassesUnchangedAndIsCounted()
        Dim JobId As Guid = Guid.NewGuid()
        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")

        Dim Bytes As ArraySegment(Of Byte) = Encoder.WriteMessage(NewMessage("hello", "JobId", JobId), 65536, Buffers, 0)
        ' Reading back with the same encoder counts once in each direction, so the job shows one
        ' write and one read.
        Dim Back As Message = Encoder.ReadMessage(Bytes, Buffers, Encoder.ContentType)

        Assert.Equal("hello", Back.GetBody(Of String)())
        Assert.Equal(JobId, Back.Headers.GetHeader(Of Guid)("JobId", "MELRADEX"))
        Assert.Equal(1, Throttle(JobId).WriteCount)
        Assert.Equal(1, Throttle(JobId).ReadCount)
    End Sub

    <Fact>
    Public Sub StreamedWriteCountsEachChunk()
        Dim Encoder As MessageEncoder = NewEncoder("http://streamhost:8080/JalviLiaTests")
        Dim Agent As Long = Throttle(Guid.Empty).WriteEncodedBytes
        ' With no DestMachine header, the endpoint is expected to come from the address host,
        ' looked up in upper case.
        Dim Endpoint As Long = Throttle.StatisticsForEndpoint("STREAMHOST", 0, 0).WriteEncodedBytes
        Dim Output As New IO.MemoryStream

        Encoder.WriteMessage(NewMessage(New String("x"c, 5000)), Output)

        ' The message itself adds the TCP overhead of 0 bytes, 114, to the agent only.
        Assert.Equal(Agent + Output.ToArray().Length + 114, Throttle(Guid.Empty).WriteEncodedBytes)
        Assert.Equal(Endpoint + Output.ToArray().Length, Throttle.StatisticsForEndpoint("STREAMHOST", 0, 0).WriteEncodedBytes)
    End Sub

    <Fact>
    Public Sub FailingInnerEncoderIsAttachedAndRethrown()
        Dim Inner As New FailingEncodingElement With {.Failures = 3}
        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests", Inner)
        ' With Failures = 3, all three calls below throw. ClearLog runs after the encoder is
        ' built, so LogText holds only the lines these calls write.
        ClearLog()

        Assert.Throws(Of InvalidOperationException)(Function() Encoder.ReadMessage(Segment(Envelope("")), Buffers, Encoder.ContentType))
        Assert.Throws(Of InvalidOperationException)(Function() Encoder.ReadMessage(New IO.MemoryStream(Envelope("")), 65536, Encoder.ContentType))
        Assert.Throws(Of InvalidOperationException)(Sub() Encoder.WriteMessage(NewMessage("hello"), New IO.MemoryStream))
        Assert.Contains("inner encoder failed", LogText())
    End Sub

    <Fact>
    Public Sub FailedBufferedWriteIsTriedOnceMore()
        Dim Inner As New FailingEncodingElement With {.Failures = 1}
        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests", Inner)

        ' The first inner write throws and the second succeeds, so the wrapper must have tried
        ' again: Calls is 2 and the bytes still decode.
        Dim Bytes As ArraySegment(Of Byte) = Encoder.WriteMessage(NewMessage("hello"), 65536, Buffers, 0)

        Assert.Equal(2, Inner.Calls)
        Assert.Equal("hello", Encoder.ReadMessage(Bytes, Buffers, Encoder.ContentType).GetBody(Of String)())
    End Sub

End Class
