Public Class CCallContext
    Public Enum eAction
        aaUnkown = 0 ' no action
        aaResolved            ' resolution of current action
        aaDefault             ' Get parameter default: to be resolved
        aaGUISetParam         ' Set parameter by GUI
        aaPrivFuncSetParam    ' Set parameter by private function
        aaFrameSetParam       ' Set parameter by framework
        aaGetExtControl       ' Read access of external GUI control
        aaReadDevice          ' Read device
        aaWriteDevice         ' Write device
        aaLoadFile            ' Load file
        aaSaveFile            ' Save file
    End Enum

    Private m_OriginAction As eAction = eAction.aaUnkown
    Private m_InterimAction As eAction = eAction.aaUnkown

    ''' <summary>
    ''' Indexed by the numeric value of eAction, so entries must follow the enum order. For example,
    ''' aaReadDevice (7) maps to efReadDevice, aaLoadFile (9) to efInitBlk and aaSaveFile (10) to
    ''' efCheckBlk. An enum member added without a table entry makes GetAction throw.
    ''' </summary>
    Private Shared m_ActionTable() As PrivateFunctions.TCurrentAction = {PrivateFunctions.TCurrentAction.efNoCall, _
        PrivateFunctions.TCurrentAction.efNoCall, PrivateFunctions.TCurrentAction.efNoCall, _
        PrivateFunctions.TCurrentAction.efSetParam, PrivateFunctions.TCurrentAction.efSetParam, _
        PrivateFunctions.TCurrentAction.efSetParam, PrivateFunctions.TCurrentAction.efSetParam, _
        PrivateFunctions.TCurrentAction.efReadDevice, _
        PrivateFunctions.TCurrentAction.efWriteDevice, PrivateFunctions.TCurrentAction.efInitBlk, _
        PrivateFunctions.TCurrentAction.efCheckBlk}

    Public Shared Function GetAction(ByVal aAction As eAction) As PrivateFunctions.TCurrentAction
        ' There is no range check, so a value outside 0 to 10 throws IndexOutOfRangeException.
        Return m_ActionTable(aAction)
    End Function

    Public WriteOnly Property OriginAction() As eAction
        Set(ByVal Value As eAction)
            m_OriginAction = Value
        End Set
    End Property

    Public WriteOnly Property InterimsAction() As eAction
        Set(ByVal Value As eAction)
            m_InterimAction = Value
        End Set
    End Property

    ReadOnly Property CurrentAction() As eAction
        Get
            ' Once an interim action is set, it hides the origin action until it is reset to
            ' aaUnkown.
            If (m_InterimAction <> eAction.aaUnkown) Then
                Return m_InterimAction
            End If
            Return m_OriginAction
        End Get
    End Property
End Class
