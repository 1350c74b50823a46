' Stand-in for the maker's MELRADEXStdBaseWLib, which no registry serves: only the members that
' src/ calls, written from those calls.
Namespace MELRADEXStdBaseWLib

    Public Class MELRADEXBaseW

        ''' <summary>
        ''' Milliseconds from the monotonic Stopwatch clock; always above 0.
        ''' </summary>
        Public Shared Function HighResTimer() As Double
            Return Stopwatch.GetTimestamp() * 1000.0 / Stopwatch.Frequency
        End Function

        ''' <summary>
        ''' Sleeps until Milliseconds have passed on HighResTimer. DoEvents is taken for the callers'
        ''' signature: a library has no window messages to pump.
        ''' </summary>
        Public Shared Sub SleepHighRes(Milliseconds As Double, DoEvents As Boolean)
            Dim EndTime As Double = HighResTimer() + Milliseconds
            Dim Remaining As Double = Milliseconds

            While Remaining > 0
                Threading.Thread.Sleep(CInt(Math.Ceiling(Remaining)))
                Remaining = EndTime - HighResTimer()
            End While
        End Sub

    End Class

End Namespace
