Public Class EncoderTests

    Private ReadOnly Buffers As BufferManager = BufferManager.CreateBufferManager(0, 1000000)

    <Fact>
    Public Sub MessagePassesUnchangedAndIsCounted()
        Dim JobId As Guid = Guid.NewGuid()
        Dim Encoder As MessageEncoder = NewEncoder("http://127.0.0.1:8080/JalviLiaTests")

        Dim Bytes As ArraySegment(Of Byte) = Encoder.WriteMessage(NewMessage("hello", "JobId", JobId), 65536, Buffers, 0)
        Dim Back As Message = Encoder.ReadMessage(Bytes, Buffers, Encoder.ContentType)

        Assert.Equal("hello", Back.GetBody(Of String)())
        Assert.Equal(JobId, Back.Headers.GetHeader(Of Guid)("JobId", "MELRADEX"))
        Assert.Equal(1, Throttle(JobId).WriteCount)
        Assert.Equal(1, Throttle(JobId).ReadCount)
    End Sub

End Class
