<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The one MELRADEXBase of the tests, as the throttle keeps the first one it is given, with its log
''' started, and the lines it writes.
''' </summary>
Friend Module TestBase

    Friend ReadOnly LogLines As New List(Of String)
    Friend ReadOnly Base As MELRADEXBase = StartBase()

    Private Function StartBase() As MELRADEXBase
        Dim b As New MELRADEXBase With {.LogTaskId = "Tests"}
        b.cMELRADEXLog.LogStart(True, True, 1000)
        Trace.Listeners.Add(New LineCollector)
        MELRADEXThrottle.CreateThrottleClass(b)
        Return b
    End Function

    Friend Sub ClearLog()
        SyncLock LogLines
            LogLines.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The lines written to the log since ClearLog, one text.
    ''' </summary>
    Friend Function LogText() As String
        SyncLock LogLines
            Return String.Join(vbLf, LogLines)
        End SyncLock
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

    Friend ReadOnly Buffers As BufferManager = BufferManager.CreateBufferManager(0, 1000000)

    Friend Const StringBody As String = "<string xmlns=""http://schemas.microsoft.com/2003/10/Serialization/"">hello</string>"

    ''' <summary>
    ''' The bytes of a SOAP 1.2 envelope with HeadersXml in its header and BodyXml in its body.
    ''' </summary>
    Friend Function Envelope(HeadersXml As String, Optional BodyXml As String = StringBody) As Byte()
        Return Text.Encoding.UTF8.GetBytes("<s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope"" xmlns:a=""http://www.w3.org/2005/08/addressing"">" &
                                           "<s:Header><a:Action s:mustUnderstand=""1"">urn:test</a:Action>" & HeadersXml &
                                           "</s:Header><s:Body>" & BodyXml & "</s:Body></s:Envelope>")
    End Function

    ''' <summary>
    ''' A "MELRADEX" header for Envelope.
    ''' </summary>
    Friend Function Header(Name As String, Value As Object) As String
        Return $"<{Name} xmlns=""MELRADEX"">{Value}</{Name}>"
    End Function

    ''' <summary>
    ''' Bytes in a buffer of Buffers, as WCF hands them to a buffered read.
    ''' </summary>
    Friend Function Segment(Bytes() As Byte) As ArraySegment(Of Byte)
        Dim Buffer() As Byte = Buffers.TakeBuffer(Bytes.Length)
        Bytes.CopyTo(Buffer, 0)
        Return New ArraySegment(Of Byte)(Buffer, 0, Bytes.Length)
    End Function

    ''' <summary>
    ''' The rule of MELRADEXThrottle.TCPTransmissionLoad: 114 bytes of overhead a 1460 byte segment.
    ''' </summary>
    Friend Function Load(Bytes As Long) As Long
        Return ((Bytes - 1) \ 1460 + 1) * 114 + Bytes
    End Function

    Friend ReadOnly Property Throttle As MELRADEXThrottle
        Get
            Return MELRADEXThrottle.cMELRADEXThrottle
        End Get
    End Property

End Module
