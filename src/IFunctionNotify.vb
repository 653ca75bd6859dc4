''' <summary>
''' Receives events from function runs; CFunctionDepend never forwards ftNothing (zero).
''' </summary>
Public Interface IFunctionNotify
    Enum ftEvent
        ftNothing               = &H0
        ftArgState              = &H1
        ftArgValue              = &H2
    End Enum

    Sub Notify(ByVal anEventId As ftEvent)
End Interface
