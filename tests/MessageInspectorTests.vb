''' <summary>
''' Checks that MessageInspector's two dispatch hooks return no correlation state and leave the
''' request and reply as the same objects, with the request body still readable.
''' </summary>
Public Class MessageInspectorTests

    <Fact>
    Public Sub LeavesMessagesUntouched()
        Dim Request As Message = NewMessage("hello"), Reply As Message = NewMessage("reply")
        Dim Sent As Message = Request, Replied As Message = Reply
        Dim Inspector As New MessageInspector

        Assert.Null(Inspector.AfterReceiveRequest(Request, Nothing, Nothing))
        Inspector.BeforeSendReply(Reply, Nothing)

        Assert.Same(Sent, Request)
        Assert.Same(Replied, Reply)
        Assert.Equal("hello", Request.GetBody(Of String)())
    End Sub

End Class
