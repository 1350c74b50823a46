<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The one MELRADEXBase of the tests, as the throttle keeps the first one it is given, with its log
''' started, and the lines it writes.
''' </summary>
Friend Module TestBase

    Friend ReadOnly Base As MELRADEXBase = StartBase()
    Friend ReadOnly LogLines As New List(Of String)

    Private Function StartBase() As MELRADEXBase
        Dim b As New MELRADEXBase With {.LogTaskId = "Tests"}
        b.cMELRADEXLog.LogStart(True, True, 1000)
        Trace.Listeners.Add(New LineCollector)
        Return b
    End Function

    Private Class LineCollector
        Inherits TraceListener

        Public Overrides Sub Write(message As String)
            WriteLine(message)
        End Sub

        Public Overrides Sub WriteLine(message As String)
            SyncLock LogLines
                LogLines.Add(message)
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The encoder that a CountingEncoderBindingElement for Address builds around Inner.
    ''' </summary>
    Friend Function NewEncoder(Address As String, Optional Inner As MessageEncodingBindingElement = Nothing,
                               Optional MaxMessageSize As Integer = 1000000) As MessageEncoder
        Dim Element As New CountingEncoderBindingElement(Base, If(Inner, New TextMessageEncodingBindingElement()),
                                                         Address, "JalviLiaTests", MaxMessageSize)
        Return Element.CreateMessageEncoderFactory().Encoder
    End Function

    ''' <summary>
    ''' A message with Body and one "MELRADEX" header for each pair of Headers.
    ''' </summary>
    Friend Function NewMessage(Body As String, ParamArray Headers() As Object) As Message
        Dim m As Message = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "urn:test", Body)
        For i As Integer = 0 To Headers.Length - 1 Step 2
            m.Headers.Add(MessageHeader.CreateHeader(CStr(Headers(i)), "MELRADEX", Headers(i + 1)))
        Next
        Return m
    End Function

    Friend ReadOnly Property Throttle As MELRADEXThrottle
        Get
            Return MELRADEXThrottle.cMELRADEXThrottle
        End Get
    End Property

End Module
