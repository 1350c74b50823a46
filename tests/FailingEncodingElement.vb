''' <summary>
''' An inner encoding element whose encoder throws on its next Failures calls, and then lets a
''' text encoder do the work. Calls counts every call.
''' </summary>
Friend Class FailingEncodingElement
    Inherits MessageEncodingBindingElement

    ''' <summary>
    ''' Failures counts the calls still to throw and drops by one on each throw; at 0 every call
    ''' passes through to the text encoder.
    ''' </summary>
    Friend Failures As Integer
    Friend Calls As Integer
    Private ReadOnly Inner As New TextMessageEncodingBindingElement

    ''' <summary>
    ''' The version is read from and set on the inner text element, so the factory and encoder built
    ''' from it report the same version.
    ''' </summary>
    Public Overrides Property MessageVersion As MessageVersion
        Get
            Return Inner.MessageVersion
        End Get
        Set(value As MessageVersion)
            Inner.MessageVersion = value
        End Set
    End Property

    Public Overrides Function CreateMessageEncoderFactory() As MessageEncoderFactory
        Return New Factory(Me)
    End Function

    ''' <summary>
    ''' Returns this instance rather than a copy, so any clone taken of the element shares Failures
    ''' and Calls with the test that set them.
    ''' </summary>
    Public Overrides Function Clone() As BindingElement
        Return Me
    End Function

    ''' <summary>
    ''' With Failures = 1, the first call makes Calls 1 and throws, leaving Failures at 0; the
    ''' second call makes Calls 2 and returns, so the inner encoder runs.
    ''' </summary>
    Private Sub Fail()
        Calls += 1
        If Failures > 0 Then
            Failures -= 1
            Throw New InvalidOperationException("inner encoder failed")
        End If
    End Sub

    Private Class Factory
        Inherits MessageEncoderFactory

        Private ReadOnly m_Encoder As MessageEncoder

        Public Sub New(Owner As FailingEncodingElement)
            ' Each factory builds one FailingEncoder around the inner text element's encoder.
            ' Every such encoder points at the same Owner, so they all draw on one Failures count.
            m_Encoder = New FailingEncoder(Owner, Owner.Inner.CreateMessageEncoderFactory().Encoder)
        End Sub

        Public Overrides ReadOnly Property Encoder As MessageEncoder
            Get
                Return m_Encoder
            End Get
        End Property

        Public Overrides ReadOnly Property MessageVersion As MessageVersion
            Get
                Return m_Encoder.MessageVersion
            End Get
        End Property
    End Class

    Private Class FailingEncoder
        Inherits MessageEncoder

        Private ReadOnly Owner As FailingEncodingElement
        Private ReadOnly Inner As MessageEncoder

        Public Sub New(Owner As FailingEncodingElement, Inner As MessageEncoder)
            Me.Owner = Owner
            Me.Inner = Inner
        End Sub

        Public Overrides ReadOnly Property ContentType As String
            Get
                Return Inner.ContentType
            End Get
        End Property

        Public Overrides ReadOnly Property MediaType As String
            Get
                Return Inner.MediaType
            End Get
        End Property

        Public Overrides ReadOnly Property MessageVersion As MessageVersion
            Get
                Return Inner.MessageVersion
            End Get
        End Property

        Public Overrides Function ReadMessage(buffer As ArraySegment(Of Byte), bufferManager As BufferManager, contentType As String) As Message
            ' Fail runs before the inner encoder, so a failing read leaves the buffer or stream
            ' untouched and a failing write writes nothing.
            Owner.Fail()
            Return Inner.ReadMessage(buffer, bufferManager, contentType)
        End Function

        Public Overrides Function ReadMessage(stream As IO.Stream, maxSizeOfHeaders As Integer, contentType As String) As Message
            Owner.Fail()
            Return Inner.ReadMessage(stream, maxSizeOfHeaders, contentType)
        End Function

        Public Overrides Function WriteMessage(message As Message, maxMessageSize As Integer, bufferManager As BufferManager, messageOffset As Integer) As ArraySegment(Of Byte)
            Owner.Fail()
            Return Inner.WriteMessage(message, maxMessageSize, bufferManager, messageOffset)
        End Function

        Public Overrides Sub WriteMessage(message As Message, stream As IO.Stream)
            Owner.Fail()
            Inner.WriteMessage(message, stream)
        End Sub
    End Class

End Class
