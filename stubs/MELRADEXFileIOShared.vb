' Stand-in for the maker's MELRADEXFileIOShared, which no registry serves: only the members that
' src/ calls, written from those calls.
Namespace MELRADEXFileIOShared

    ''' <summary>
    ''' The counters of one job, task, endpoint or the whole agent.
    ''' </summary>
    Public Class TransmissionStatistics
        Public Property JobId As Guid
        Public Property JobDisplayId As String
        Public Property JobJournalLogTaskId As String
        Public Property URIPath As String
        Public Property ReadCount As Long
        Public Property ReadDataBytes As Long
        Public Property ReadEncodedBytes As Long
        Public Property WriteCount As Long
        Public Property WriteDataBytes As Long
        Public Property WriteEncodedBytes As Long

        Public Overrides Function ToString() As String
            Return $"JobId={JobId}, JobDisplayId={JobDisplayId}, JobJournalLogTaskId={JobJournalLogTaskId}, URIPath={URIPath}, " &
                   $"ReadCount={ReadCount:n0}, ReadDataBytes={ReadDataBytes:n0}, ReadEncodedBytes={ReadEncodedBytes:n0}, " &
                   $"WriteCount={WriteCount:n0}, WriteDataBytes={WriteDataBytes:n0}, WriteEncodedBytes={WriteEncodedBytes:n0}"
        End Function
    End Class

    Public Class MELRADEXMsgHeader(Of T)

        ''' <summary>
        ''' The value of the header Name in the namespace "MELRADEX", or T's default where the
        ''' message has none.
        ''' </summary>
        Public Shared Function ValueFromHeaders(Headers As ServiceModel.Channels.MessageHeaders, Name As String) As T
            Dim Index As Integer = Headers.FindHeader(Name, "MELRADEX")
            If Index < 0 Then Return Nothing

            Return Headers.GetHeader(Of T)(Index)
        End Function

    End Class

End Namespace
