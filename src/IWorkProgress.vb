''' <summary>
''' Contract for reporting a keyed task's progress, phase, messages and final success or failure.
''' </summary>
Public Interface IWorkProgress
    Property Progress() As Integer
    Sub SetMessage(ByVal anProgress As Integer, ByVal astrErrorMsg As String)
    Property Phase() As Integer
    ReadOnly Property Key() As String
    Sub Finished(ByVal abSucceeded As Boolean)

End Interface
