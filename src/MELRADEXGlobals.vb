''' <summary>
''' What every class of the library shares: the MELRADEXBase that they log through, set by
''' CountingEncoderBindingElement.New and MELRADEXThrottle.CreateThrottleClass.
''' </summary>
Friend Module MELRADEXGlobals

    Friend cMELRADEX As MELRADEXStdBaseLib.MELRADEXBase

    Friend Sub MELRADEX_AssertErrAttach(ex As Exception, Message As String, Extra As String)
        cMELRADEX.MELRADEX_ErrAttach(0, Message, False, -1, False, 0, 0, ex, Extra)
    End Sub

End Module
