' Global data shared by function depends: language texts by key, the application environment, a
' parameter notifier and the call context.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Public Interface IMirrorGlobalData
    Inherits IProcessMirrorGlobalData

    Function GetLanguageText(ByVal astrKey As String) As String

    ReadOnly Property Environment() As CAppEnvironment

    ReadOnly Property ParameterNotify() As IParameterNotify
    ReadOnly Property CallContext() As CCallContext

End Interface
