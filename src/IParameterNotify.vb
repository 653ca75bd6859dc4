' Contract for setting a parameter's process value, returning a Boolean result.
Imports ICS.Libraries.Core
Imports ICS.Libraries.TrovisCore
Imports ICS.Libraries.ProcessModel

Public Interface IParameterNotify
    Function SetValue(ByVal aParameter As CParameter, ByVal aValue As CProcessValue) As Boolean
End Interface
