' Stand-in for the maker's MELRADEXStdBaseLib, which no registry serves: only the members that
' src/ calls, written from those calls. The log writes its lines to System.Diagnostics.Trace.
Imports MELRADEXStdEnumLib

Namespace MELRADEXStdBaseLib

    Public Class MELRADEXBase

        Public Enum MELRADEXProgramIds
            BackupProcAgent = 1
            JournalAgent = 2
        End Enum

        Public Enum EventSeverity
            Information
        End Enum

        Public Enum EventCategory
            General
        End Enum

        Public Enum EnterExitTraceLevels
            None
            Routine
        End Enum

        ''' <summary>
        ''' Each log line is written under this task id.
        ''' </summary>
        Public Property LogTaskId As String = ""
        Public Property DebugMode As Boolean
        Public Property MELRADEXProgramId As MELRADEXProgramIds
        Public ReadOnly Property cMELRADEXLog As MELRADEXLog

        Private ReadOnly m_Routines As New Dictionary(Of Integer, KeyValuePair(Of String, Double))
        Private m_LastHandle As Integer

        Public Sub New()
            cMELRADEXLog = New MELRADEXLog(Me)
        End Sub

        ''' <summary>
        ''' Writes an enter line for Routine when Level is above None and the log is active with
        ''' Detail9. Returns the handle for MELRADEXExit, 0 when nothing was written.
        ''' </summary>
        Public Function MELRADEXEnter(Routine As String, Level As EnterExitTraceLevels) As Integer
            If Level <= EnterExitTraceLevels.None OrElse Not cMELRADEXLog.LogIsActive OrElse
               (cMELRADEXLog.DetailLevel And MELRADEXEnums.LogDetailLevels.Detail9) = 0 Then Return 0

            Dim Handle As Integer
            SyncLock m_Routines
                m_LastHandle += 1
                Handle = m_LastHandle
                m_Routines.Add(Handle, New KeyValuePair(Of String, Double)(Routine, MELRADEXStdBaseWLib.MELRADEXBaseW.HighResTimer()))
            End SyncLock

            cMELRADEXLog.InsertMsg("Enter " & Routine)
            Return Handle
        End Function

        ''' <summary>
        ''' Writes the exit line, with the time spent, for a handle from MELRADEXEnter.
        ''' </summary>
        Public Sub MELRADEXExit(Handle As Integer)
            Dim Entry As KeyValuePair(Of String, Double) = Nothing

            SyncLock m_Routines
                If Not m_Routines.TryGetValue(Handle, Entry) Then Exit Sub
                m_Routines.Remove(Handle)
            End SyncLock

            cMELRADEXLog.InsertMsg($"Exit {Entry.Key}, {MELRADEXStdBaseWLib.MELRADEXBaseW.HighResTimer() - Entry.Value:n3} ms")
        End Sub

        ''' <summary>
        ''' Writes the error into the log. ShowMessage and WriteEventLog are taken for the callers'
        ''' signature: a library has no window and this machine no event log.
        ''' </summary>
        Public Sub MELRADEX_ErrAttach(ErrNumber As Integer, ErrMessage As String, ShowMessage As Boolean, ErrLine As Integer,
                                      WriteEventLog As Boolean, Severity As EventSeverity, Category As EventCategory,
                                      ex As Exception, Optional Extra As String = "")
            Dim Msg As String = $"Error {ErrNumber} ({Severity}, {Category})"
            If ErrLine >= 0 Then Msg &= $" at line {ErrLine}"
            If Len(ErrMessage) > 0 Then Msg &= ": " & ErrMessage
            If ex IsNot Nothing Then Msg &= $": {ex.GetType.FullName}: {ex.Message}"
            If Len(Extra) > 0 Then Msg &= ", " & Extra

            cMELRADEXLog.InsertMsg(Msg)
        End Sub

        ''' <summary>
        ''' A byte count in bytes, KB, MB or GB, with one decimal unless NoFraction; units of 1024
        ''' unless Use1000, and the exact count behind it when ShowBytes.
        ''' </summary>
        Public Function MELRADEX_FormatByteCount(ByteCount As Long, ShowBytes As Boolean, Use1000 As Boolean, NoFraction As Boolean) As String
            Dim UnitSize As Double = If(Use1000, 1000, 1024)
            Dim Units() As String = {"bytes", "KB", "MB", "GB", "TB"}
            Dim Value As Double = ByteCount
            Dim Unit As Integer = 0

            While Math.Abs(Value) >= UnitSize AndAlso Unit < Units.Length - 1
                Value /= UnitSize
                Unit += 1
            End While

            Dim Text As String = If(Unit = 0, $"{ByteCount:n0} bytes", Value.ToString(If(NoFraction, "n0", "n1")) & " " & Units(Unit))
            If ShowBytes AndAlso Unit > 0 Then Text &= $" ({ByteCount:n0} bytes)"

            Return Text
        End Function

        ''' <summary>
        ''' The name of Value in EnumType; flags are joined with ", ".
        ''' </summary>
        Public Function MELRADEX_EnumGetName(EnumType As Type, Value As Object) As String
            Return [Enum].ToObject(EnumType, Value).ToString()
        End Function

        Public Function MELRADEX_NoBackslashAtEnd(Path As String) As String
            Return Path.TrimEnd("\"c)
        End Function

        ''' <summary>
        ''' Logs the name and version of the library that calls it.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Public Sub TraceDLLVersion()
            Dim Name As Reflection.AssemblyName = Reflection.Assembly.GetCallingAssembly().GetName()
            cMELRADEXLog.InsertMsg($"{Name.Name} version {Name.Version}")
        End Sub

    End Class

    ''' <summary>
    ''' The log of a MELRADEXBase. Once started, each line goes to System.Diagnostics.Trace, and the
    ''' last WrapSize lines are kept for DumpWrapTrace.
    ''' </summary>
    Public Class MELRADEXLog

        Private ReadOnly m_Owner As MELRADEXBase
        Private ReadOnly m_WrapLines As New Queue(Of String)
        Private m_WrapSize As Integer

        Public ReadOnly Property LogIsActive As Boolean

        ''' <summary>
        ''' MELRADEXEnums.LogDetailLevels flags.
        ''' </summary>
        Public Property DetailLevel As Integer

        Friend Sub New(Owner As MELRADEXBase)
            m_Owner = Owner
        End Sub

        ''' <summary>
        ''' Starts the log, keeping the last WrapSize lines from now on. ClearWrap drops the lines
        ''' kept so far; WriteHeader writes a first line with the detail level.
        ''' </summary>
        Public Sub LogStart(WriteHeader As Boolean, ClearWrap As Boolean, WrapSize As Integer)
            SyncLock m_WrapLines
                _LogIsActive = True
                m_WrapSize = WrapSize
                If ClearWrap Then m_WrapLines.Clear()
            End SyncLock

            If WriteHeader Then InsertMsg($"Log started, DetailLevel={CType(DetailLevel, MELRADEXEnums.LogDetailLevels)}")
        End Sub

        ''' <summary>
        ''' Writes one line under the owner's current LogTaskId, when the log is active.
        ''' </summary>
        Public Sub InsertMsg(Message As String, Optional WithTime As Boolean = True, Optional WithTaskId As Boolean = True)
            If Not LogIsActive Then Exit Sub

            Dim Line As String = Message
            If WithTaskId Then Line = $"[{m_Owner.LogTaskId}] " & Line
            If WithTime Then Line = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") & Line

            SyncLock m_WrapLines
                m_WrapLines.Enqueue(Line)
                While m_WrapLines.Count > m_WrapSize
                    m_WrapLines.Dequeue()
                End While
            End SyncLock

            Trace.WriteLine(Line)
        End Sub

        ''' <summary>
        ''' Writes out again the lines kept, oldest first; ClearAfterDump drops them afterwards.
        ''' </summary>
        Public Sub DumpWrapTrace(ClearAfterDump As Boolean)
            Dim Lines() As String

            SyncLock m_WrapLines
                Lines = m_WrapLines.ToArray()
                If ClearAfterDump Then m_WrapLines.Clear()
            End SyncLock

            Trace.WriteLine($"Wrap trace of [{m_Owner.LogTaskId}]: {Lines.Length:n0} lines")
            For Each Line In Lines
                Trace.WriteLine("  " & Line)
            Next
        End Sub

    End Class

End Namespace
