' Wraps a stream for the encoder so that message bytes are counted as they pass through. Each read
' adds its returned count to BytesReadFromStream, which the encoder passes to SaveReadStatistics
' after the inner encoder finishes. Each write reports its chunk to the throttle's stream
' counters, together with the job, task and machine name given at construction. The other members
' forward straight to the inner stream, and failures in counting or logging go to
' MELRADEX_ErrAttach instead of being thrown.
Option Explicit On
Option Strict On

Imports System.IO

Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib

Imports System.Text

Imports System.Diagnostics

Public Class CountingStream
    Inherits Stream

    Private ReadOnly bindingElement As CountingEncoderBindingElement
    Private ReadOnly innerStream As Stream

    Private m_JobId As Guid
    Private m_TaskId As Guid
    Private m_MachineName As String

    ''' <summary>
    ''' Running total for this instance only. The encoder creates a new CountingStream for each
    ''' stream read, so each message starts at zero.
    ''' </summary>
    Public ReadOnly Property BytesReadFromStream As Integer

    Public Sub New(bindingElement As CountingEncoderBindingElement, innerStream As Stream,
                   JobId As Guid, TaskId As Guid, MachineName As String)
        MyBase.New()
        Me.bindingElement = bindingElement
        Me.innerStream = innerStream

        m_JobId = JobId
        m_TaskId = TaskId
        m_MachineName = MachineName

        ' trace this (only when needed) using the LogTaskId from the CountingEncoderBindingElement
        If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.WcfEncoderTrace) <> 0 Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Created CountingStream. JobId={0}, TaskId={1}, MachineName={2}, EndpointAddress={3}",
                                                 JobId.ToString, TaskId.ToString, MachineName, bindingElement.EndpointAddress),
                                                 True, True)
        End If

    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return innerStream.CanRead
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return innerStream.CanSeek
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return innerStream.CanWrite
        End Get
    End Property

    ''' <summary>
    ''' Closing the wrapper also closes the inner stream.
    ''' </summary>
    Public Overrides Sub Close()
        innerStream.Close()
    End Sub

    Public Overrides Sub Flush()
        innerStream.Flush()
    End Sub

    Public Overrides ReadOnly Property Length As Long
        Get
            Return innerStream.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return innerStream.Position
        End Get
        Set(value As Long)
            innerStream.Position = value
        End Set
    End Property

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        ' The inner read runs outside the Try, so its failures reach the caller uncounted. At end
        ' of stream it returns 0, which leaves the total unchanged.
        Dim answer = innerStream.Read(buffer, offset, count)
        Try
            ' Seeking does not reset the total, so bytes read again after a Seek are counted
            ' again.
            _BytesReadFromStream += answer

            If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.WcfEncoderTrace) <> 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ReadMessage Stream Bytes={0:n0}, Total Reads={1:n0}, Total Read Bytes={2:n0}, Buffer Size={3:n0}",
                                                      answer, Me.BytesReadFromStream,
                                                      cMELRADEX.MELRADEX_FormatByteCount(Me.BytesReadFromStream, False, False, False), buffer.Count),
                                                      True, True)
            End If
        Catch ex As Exception
            ' A counting or tracing failure is only passed to MELRADEX_ErrAttach, so the bytes
            ' already read are still returned to the encoder.
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
        End Try

        Return answer
    End Function

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Return innerStream.Seek(offset, origin)
    End Function

    Public Overrides Sub SetLength(value As Long)
        innerStream.SetLength(value)
    End Sub

    ' The write method is called by WCF each time a buffer is filled with the message
    ' It allows us to count the total number of bytes transfered
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)

        Dim LogMsg As StringBuilder = Nothing
        Dim LogDetailLevel As MELRADEXEnums.LogDetailLevels = CType(cMELRADEX.cMELRADEXLog.DetailLevel, MELRADEXEnums.LogDetailLevels)

        'For performance, only create a stringbuilder if logging is enabled
        If cMELRADEX.cMELRADEXLog.LogIsActive Then LogMsg = New StringBuilder(1024)

        ' The chunk is written before it is counted. If the inner write throws, the chunk is not
        ' counted and the exception propagates to the encoder.
        innerStream.Write(buffer, offset, count)

        Try
            If Not MELRADEXThrottle.cMELRADEXThrottle Is Nothing Then
                ' The requested count is reported because Stream.Write either writes all count
                ' bytes or throws. For example, three 4096-byte chunks make three calls of 4096
                ' each, 12,288 bytes in all.
                MELRADEXThrottle.cMELRADEXThrottle.IncrementWriteStreamCounters(m_JobId, m_TaskId, m_MachineName, count, LogDetailLevel, LogMsg)
            End If
        Catch ex As Exception
            cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex)
        End Try

    End Sub

End Class
