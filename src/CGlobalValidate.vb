' Runs a Boolean validation function for a call-context action and ignores its result.
' NotifyAction records an action, and a later Execute(aaResolved) uses it and then clears it. For
' example, after NotifyAction(aaWriteDevice), Execute(aaResolved) runs with aaWriteDevice, and a
' second Execute(aaResolved) does nothing.
Imports ICS.Libraries.ProcessModel

Public Class CGlobalValidate
    Private m_Depend As CProcessDepend = Nothing
    Private m_NotifiedAction As CCallContext.eAction = CCallContext.eAction.aaUnkown

    Public Sub New(ByVal aDepend As CProcessDepend)
        m_Depend = aDepend
    End Sub

    Public Sub Execute(ByVal aAction As CCallContext.eAction)
        ' get current action
        Dim action As CCallContext.eAction = aAction

        If (action = CCallContext.eAction.aaResolved) Then action = m_NotifiedAction
        If (action = CCallContext.eAction.aaUnkown) Then Return

        ' The dependency is resolved on every call. A non-function result gives a wrapper with no
        ' function, so IsExecutable is False and nothing runs.
        Dim depend As CProcessDepend = m_Depend.Resolve(Nothing)
        If (depend IsNot CInvalidDepend.Exemplar) Then
            Dim dependAction As CDependAction = New _
                CDependAction(CFunctionDepend.TryCast(depend), action)

            If (dependAction.IsExecutable(New TypeCode() {TypeCode.Boolean})) Then
                Dim bCalled As Boolean = False

                dependAction.ExecuteBool(bCalled)
            End If
        End If

        If (aAction = CCallContext.eAction.aaResolved) Then
            m_NotifiedAction = CCallContext.eAction.aaUnkown
        End If
    End Sub

    Public Sub NotifyAction(ByVal aAction As CCallContext.eAction)
        m_NotifiedAction = aAction
    End Sub
End Class
