' Stand-in for the maker's MELRADEXStdEnumLib, which no registry serves: only the members that
' src/ calls, written from those calls.
Namespace MELRADEXStdEnumLib

    Public Class MELRADEXEnums

        ''' <summary>
        ''' Flags held in MELRADEXLog.DetailLevel. WcfEncoderTrace is &amp;H200, as CountingEncoder.vb says.
        ''' </summary>
        <Flags>
        Public Enum LogDetailLevels
            Detail7 = &H40
            Detail8 = &H80
            Detail9 = &H100
            WcfEncoderTrace = &H200
        End Enum

    End Class

End Namespace
