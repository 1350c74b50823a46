Option Explicit On
Option Strict On

Imports System.IO
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Configuration

Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib

Imports System.Text

Imports System.Diagnostics

''' <summary>
''' Forwards content type, media type and version to the inner encoder and lets it do all reading
''' and writing. Around each call it reports byte counts to the throttle and writes trace lines.
''' Exceptions are attached with MELRADEX_ErrAttach; only a failure of the inner encoder then
''' reaches the caller.
''' </summary>
Public Class CountingEncoder
    Inherits MessageEncoder

    Private Shared HeaderNamespace As String = "MELRADEX"

    Private ReadOnly m_BindingElement As CountingEncoderBindingElement
    Private ReadOnly m_InnerEncoder As MessageEncoder

    ''' <summary>
    ''' Logs under the binding element's task id, then puts the caller's id back.
    ''' </summary>
    Public Sub New(ByVal bindingElement As CountingEncoderBindingElement, ByVal innerEncoder As MessageEncoder)
        MyBase.New()

        Dim saveLogTaskId As String = cMELRADEX.LogTaskId
        cMELRADEX.LogTaskId = bindingElement.LogTaskId

        Me.m_BindingElement = bindingElement
        Me.m_InnerEncoder = innerEncoder

        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Created CountingEncoder. EndpointAddress={0}, DetailLevel={1}, ContentType={2}, MediaType={3}",
                                                 m_BindingElement.EndpointAddress,
                                                 cMELRADEX.MELRADEX_EnumGetName(GetType(MELRADEXEnums.LogDetailLevels), cMELRADEX.cMELRADEXLog.DetailLevel),
                                                 m_InnerEncoder.ContentType, m_InnerEncoder.MediaType))
        End If

        cMELRADEX.LogTaskId = saveLogTaskId
    End Sub

    Public Overrides ReadOnly Property ContentType() As String
        Get
            Return Me.m_InnerEncoder.ContentType
        End Get
    End Property

    Public Overrides ReadOnly Property MediaType() As String
        Get
            Return Me.m_InnerEncoder.MediaType
        End Get
    End Property

    Public Overrides ReadOnly Property MessageVersion() As MessageVersion
        Get
            Return m_InnerEncoder.MessageVersion
        End Get
    End Property

    ''' <summary>
    ''' The byte count is buffer.Count, the full segment handed in. If the inner read fails, the
    ''' error is attached and rethrown, so no Nothing is returned in place of a message.
    ''' </summary>
    Public Overrides Function ReadMessage(ByVal buffer As ArraySegment(Of Byte), ByVal bufferManager As BufferManager, ByVal contentType As String) As Message

        Dim saveLogTaskId As String = cMELRADEX.LogTaskId
        Dim message As Message = Nothing

        Try
            cMELRADEX.LogTaskId = m_BindingElement.LogTaskId

            Dim LogMsg As StringBuilder = Nothing
            Dim LogDetailLevel As MELRADEXEnums.LogDetailLevels = CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)

            ' The message must exist before the throttle call, which receives it together with the
            ' byte count.
            message = Me.m_InnerEncoder.ReadMessage(buffer, bufferManager, contentType)

            ' Without a throttle there are no statistics and, since LogMsg is assigned nowhere
            ' else here, no trace lines either.
            If Not MELRADEXThrottle.cMELRADEXThrottle Is Nothing Then
                MELRADEXThrottle.cMELRADEXThrottle.SaveReadStatistics(buffer.Count, message, LogMsg, LogDetailLevel, m_BindingElement.ServiceType)
            End If

            If Not LogMsg Is Nothing Then
                ' Inserted at position 0 so this summary comes before any text the throttle call
                ' put into LogMsg.
                LogMsg.Insert(0, String.Format("ReadMessage with BufferManager. ServiceName={0}, ContentType={1}, IsEmpty={2}, IsFault={3}, ServiceType={4}",
                         m_BindingElement.ServiceName, contentType,
                         message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) & Environment.NewLine)
            End If


            WriteTraceLines(LogMsg, LogDetailLevel)

        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
            If message Is Nothing Then Throw
        Finally
            ' Runs on success and failure alike, so the caller's task id is always restored.
            cMELRADEX.LogTaskId = saveLogTaskId
        End Try

        Return message

    End Function

    'WCF will not call the ReadMessage(ArraySegment... overload
    Public Overrides Function ReadMessage(ByVal stream As System.IO.Stream,
                                          ByVal maxSizeOfHeaders As Integer, ByVal contentType As String) As Message

        Dim message As Message = Nothing
        Dim saveLogTaskId As String = cMELRADEX.LogTaskId

        Try
            cMELRADEX.LogTaskId = m_BindingElement.LogTaskId

            Dim LogMsg As StringBuilder = Nothing
            Dim LogDetailLevel As MELRADEXEnums.LogDetailLevels = CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)

            ' Reads go through cs so the bytes pulled by the inner encoder are counted. The count
            ' is taken right after ReadMessage returns; reads the message makes later still pass
            ' through cs but are not in this statistic. JobId and TaskId are Guid.Empty on the
            ' read side.
            Dim cs As CountingStream = New CountingStream(m_BindingElement, stream, Guid.Empty, Guid.Empty, Me.MachineNameFromURI(m_BindingElement.EndpointAddress))
            message = Me.m_InnerEncoder.ReadMessage(cs, maxSizeOfHeaders, contentType)

            If Not MELRADEXThrottle.cMELRADEXThrottle Is Nothing Then
                MELRADEXThrottle.cMELRADEXThrottle.SaveReadStatistics(cs.BytesReadFromStream, message, LogMsg, LogDetailLevel,
                                                            m_BindingElement.ServiceType)
            End If

            If Not LogMsg Is Nothing Then
                LogMsg.Insert(0, String.Format("ReadMessage from Stream. ServiceName={0}, maxSizeOfHeaders={1:n0}, ContentType={2}, IsEmpty={3}, IsFault={4}, ServiceType={5}",
                                            m_BindingElement.ServiceName, maxSizeOfHeaders, contentType,
                                            message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) & Environment.NewLine)
            End If

            WriteTraceLines(LogMsg, LogDetailLevel)

        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
            If message Is Nothing Then Throw
        Finally
            cMELRADEX.LogTaskId = saveLogTaskId
        End Try

        Return message

    End Function

    ''' <summary>
    ''' Declared Overloads, not Overrides, so calls made through a MessageEncoder reference never
    ''' reach it; only callers holding a CountingEncoder do.
    ''' </summary>
    Public Overloads Function ReadMessage(ByVal buffer As ArraySegment(Of Byte), ByVal bufferManager As BufferManager) As Message

        Dim saveLogTaskId As String = cMELRADEX.LogTaskId
        Dim message As Message = Nothing

        Try
            cMELRADEX.LogTaskId = m_BindingElement.LogTaskId

            Dim LogMsg As StringBuilder = Nothing
            Dim LogDetailLevel As MELRADEXEnums.LogDetailLevels = CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)

            message = Me.m_InnerEncoder.ReadMessage(buffer, bufferManager)

            If Not MELRADEXThrottle.cMELRADEXThrottle Is Nothing Then
                MELRADEXThrottle.cMELRADEXThrottle.SaveReadStatistics(buffer.Count, message, LogMsg, LogDetailLevel, m_BindingElement.ServiceType)
            End If

            If Not LogMsg Is Nothing Then
                LogMsg.Insert(0, String.Format("ReadMessage with BufferManager. ServiceName={0}, IsEmpty={1}, IsFault={2}, ServiceType={3}",
                         m_BindingElement.ServiceName,
                         message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) & Environment.NewLine)
            End If

            WriteTraceLines(LogMsg, LogDetailLevel)
        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
            If message Is Nothing Then Throw
        Finally
            cMELRADEX.LogTaskId = saveLogTaskId
        End Try

        Return message

    End Function

    ''' <summary>
    ''' Like the two-argument buffer overload, this is reached only through a CountingEncoder
    ''' reference.
    ''' </summary>
    Public Overloads Function ReadMessage(ByVal stream As System.IO.Stream,
                                      ByVal maxSizeOfHeaders As Integer) As Message

        Dim message As Message = Nothing
        Dim saveLogTaskId As String = cMELRADEX.LogTaskId

        Try
            cMELRADEX.LogTaskId = m_BindingElement.LogTaskId

            Dim LogMsg As StringBuilder = Nothing
            Dim LogDetailLevel As MELRADEXEnums.LogDetailLevels = CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)

            Dim cs As CountingStream = New CountingStream(m_BindingElement, stream, Guid.Empty, Guid.Empty, Me.MachineNameFromURI(m_BindingElement.EndpointAddress))
            message = Me.m_InnerEncoder.ReadMessage(cs, maxSizeOfHeaders)

            If Not MELRADEXThrottle.cMELRADEXThrottle Is Nothing Then
                MELRADEXThrottle.cMELRADEXThrottle.SaveReadStatistics(cs.BytesReadFromStream, message, LogMsg, LogDetailLevel, m_BindingElement.ServiceType)
            End If

            If Not LogMsg Is Nothing Then
                LogMsg.Insert(0, String.Format("ReadMessage from Stream. ServiceName={0}, maxSizeOfHeaders={1:n0}, IsEmpty={2}, IsFault={3}, ServiceType={4}",
                                            m_BindingElement.ServiceName, maxSizeOfHeaders,
                                            message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) & Environment.NewLine)
            End If

            WriteTraceLines(LogMsg, LogDetailLevel)

        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
            If message Is Nothing Then Throw
        Finally
            cMELRADEX.LogTaskId = saveLogTaskId
        End Try

        Return message

    End Function

    Public Overrides Function WriteMessage(ByVal message As Message, ByVal maxMessageSize As Integer, ByVal bufferManager As BufferManager, ByVal messageOffset As Integer) As ArraySegment(Of Byte)

        ' Never assigned here, so SaveWriteStatistics adds an unencoded length of 0 to WriteDataBytes.
        Dim UnencodedLength As Integer
        Dim saveLogTaskId As String = cMELRADEX.LogTaskId
        Dim answer As ArraySegment(Of Byte) = Nothing

        Try
            cMELRADEX.LogTaskId = m_BindingElement.LogTaskId

            Dim LogMsg As StringBuilder = Nothing
            Dim LogDetailLevel As MELRADEXEnums.LogDetailLevels = CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)

            ' The byte count is answer.Count, the length of the segment the inner encoder returns.
            answer = Me.m_InnerEncoder.WriteMessage(message, maxMessageSize, bufferManager, messageOffset)

            ' The MaxMessageSize configured on the binding element goes to the throttle, while the
            ' log line shows the maxMessageSize argument; the two may differ.
            If Not MELRADEXThrottle.cMELRADEXThrottle Is Nothing Then
                MELRADEXThrottle.cMELRADEXThrottle.SaveWriteStatistics(answer.Count, message, UnencodedLength, LogMsg, LogDetailLevel, m_BindingElement.ServiceType, m_BindingElement.MaxMessageSize)
            End If

            If Not LogMsg Is Nothing Then
                LogMsg.Insert(0, String.Format("WriteMessage with BufferManager to ArraySegment. ServiceName={0}, maxMessageSize={1}, messageOffset={2:n0}, IsEmpty={3}, IsFault={4}, ServiceType={5}",
                                             m_BindingElement.ServiceName, cMELRADEX.MELRADEX_FormatByteCount(maxMessageSize, False, False, False), messageOffset,
                                             message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) & Environment.NewLine)

            End If

            WriteTraceLines(LogMsg, LogDetailLevel)
        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
            ' Write without throttle info, just in case
            'following 3 statements moved from Finally clause, so no exception handling is required here
            If answer.Count = 0 Then
                ' A default ArraySegment has Count 0, so the write is repeated only when the
                ' failure came before the inner encoder returned. If it came later, the finished
                ' segment is returned without statistics. A message the inner encoder has begun to
                ' write cannot be written again, so its failure is rethrown instead. A failure in
                ' this second write is not caught and reaches WCF; Finally still restores the task id.
                If message.State <> MessageState.Created Then Throw
                answer = Me.m_InnerEncoder.WriteMessage(message, maxMessageSize, bufferManager, messageOffset)
            End If
        Finally
            cMELRADEX.LogTaskId = saveLogTaskId
        End Try

        Return answer

    End Function


    ''' <summary>
    ''' Reached only through a CountingEncoder reference, as with the read overloads. Its catch
    ''' retries the write the same way as the four-argument version.
    ''' </summary>
    Public Overloads Function WriteMessage(ByVal message As Message, ByVal maxMessageSize As Integer, ByVal bufferManager As BufferManager) As ArraySegment(Of Byte)

        Dim UnencodedLength As Integer
        Dim saveLogTaskId As String = cMELRADEX.LogTaskId
        Dim answer As ArraySegment(Of Byte) = Nothing

        Try
            cMELRADEX.LogTaskId = m_BindingElement.LogTaskId

            Dim LogMsg As StringBuilder = Nothing
            Dim LogDetailLevel As MELRADEXEnums.LogDetailLevels = CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)

            answer = Me.m_InnerEncoder.WriteMessage(message, maxMessageSize, bufferManager)

            If Not MELRADEXThrottle.cMELRADEXThrottle Is Nothing Then
                MELRADEXThrottle.cMELRADEXThrottle.SaveWriteStatistics(answer.Count, message, UnencodedLength, LogMsg, LogDetailLevel, m_BindingElement.ServiceType, m_BindingElement.MaxMessageSize)
            End If

            If Not LogMsg Is Nothing Then
                LogMsg.Insert(0, String.Format("WriteMessage with BufferManager to ArraySegment. ServiceName={0}, maxMessageSize={1}, IsEmpty={2}, IsFault={3}, ServiceType={4}",
                                             m_BindingElement.ServiceName, cMELRADEX.MELRADEX_FormatByteCount(maxMessageSize, False, False, False),
                                             message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) & Environment.NewLine)

            End If

            WriteTraceLines(LogMsg, LogDetailLevel)
        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
            'in case ServiceBrokerHub nake down (BufferSize), still attempt to write entry in SPIFILeJrnl 
            'attempt at Answer = Me.m_InnerEncoder.WriteMessage, 
            '  then  not run Finally clause statements in this case.  
            '     Instead, run here, similar to what was tdone for Media transfer
            If answer.Count = 0 Then
                If message.State <> MessageState.Created Then Throw
                answer = Me.m_InnerEncoder.WriteMessage(message, maxMessageSize, bufferManager)
            End If
        Finally
            cMELRADEX.LogTaskId = saveLogTaskId
        End Try

        Return answer

    End Function

    ''' <summary>
    ''' Bytes are reported chunk by chunk from CountingStream.Write, so SaveWriteStatistics gets 0
    ''' as its byte count here. A failure of the inner write is attached and rethrown, one after it
    ''' is only attached, and unlike the buffered writes nothing is retried.
    ''' </summary>
    Public Overrides Sub WriteMessage(ByVal message As Message, ByVal stream As Stream)

        Dim saveLogTaskId As String = cMELRADEX.LogTaskId
        Dim UnencodedLength As Integer
        Dim Written As Boolean

        Try
            cMELRADEX.LogTaskId = m_BindingElement.LogTaskId

            Dim LogMsg As StringBuilder = Nothing
            Dim LogDetailLevel As MELRADEXEnums.LogDetailLevels = CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)

            ' These empty ids go to IncrementWriteStreamCounters with every chunk written.
            Dim JobId As Guid = Guid.Empty
            Dim TaskId As Guid = Guid.Empty

            '2017-02-11
            Me.m_InnerEncoder.WriteMessage(message, New CountingStream(m_BindingElement, stream, JobId, TaskId, Me.MachineNameFromURI(m_BindingElement.EndpointAddress)))
            Written = True

            '2017-02-09
            If Not MELRADEXThrottle.cMELRADEXThrottle Is Nothing Then
                MELRADEXThrottle.cMELRADEXThrottle.SaveWriteStatistics(0, message, UnencodedLength, LogMsg, LogDetailLevel, m_BindingElement.ServiceType, m_BindingElement.MaxMessageSize)
            End If

            If Not LogMsg Is Nothing Then
                LogMsg.Insert(0, String.Format("WriteMessage to Stream. ServiceName={0}, IsEmpty={1}, IsFault={2}, ServiceType={3}",
                                             m_BindingElement.ServiceName, message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) & Environment.NewLine)
            End If

            WriteTraceLines(LogMsg, LogDetailLevel)
        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
            If Not Written Then Throw
        Finally
            cMELRADEX.LogTaskId = saveLogTaskId
        End Try

    End Sub

    Private Function MachineNameFromURI(ByVal AbsoluteUri As String) As String

        ' OG Url Format: net.tcp://localhost:8543/MELRADEXStatus8543

        Dim rtn As String = cMELRADEX.MELRADEX_NoBackslashAtEnd(AbsoluteUri).ToUpperInvariant
        Dim p As Integer = rtn.IndexOf("://")
        If p >= 0 Then rtn = rtn.Substring(p + 3)
        p = rtn.IndexOf(":")
        If p > 0 Then rtn = rtn.Substring(0, p)
        Return rtn

    End Function

    ' Write the trace text to the log file (from the main thread) if LogDetailLevel includes "WCF Encoder Trace" 
    ' (LogDetailLevel = &H200) and other requirements are met. Also write a correlation line to the trace log
    ' (do not write the correlation line to the MELRADEXFileIOService log)
    Private Sub WriteTraceLines(TraceMsg As StringBuilder, LogDetailLevel As MELRADEXEnums.LogDetailLevels)

        ' Nothing is logged when no trace text was built. The trace entry needs every bit of
        ' WcfEncoderTrace set in the detail level.
        If Not TraceMsg Is Nothing Then
            If (LogDetailLevel And MELRADEXEnums.LogDetailLevels.WcfEncoderTrace) <> MELRADEXEnums.LogDetailLevels.WcfEncoderTrace Then
                ' don't write the trace entry to the log
            Else
                ' write the trace entry to the log
                cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString, True, True)
            End If

            ' write the correlation info to the trace log (only if the trace log entry is not for the MELRADEXFileIOService service)
            If MELRADEXThrottle.RoutineTraceLevel > 0 AndAlso cMELRADEX.LogTaskId <> "" AndAlso cMELRADEX.LogTaskId <> m_BindingElement.LogTaskId Then     ' correlate the task for this routine call with the original task
                ' The correlation line is written under the binding element's task id and names
                ' the current id as OriginalLogTaskId; the current id is restored afterwards.
                Dim SaveLogTaskId As String = cMELRADEX.LogTaskId
                cMELRADEX.LogTaskId = m_BindingElement.LogTaskId
                cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString & ", OriginalLogTaskId=" & SaveLogTaskId, True, True)
                cMELRADEX.LogTaskId = SaveLogTaskId
            End If
        End If

    End Sub

End Class
