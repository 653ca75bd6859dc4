' Contract that CFunctionDepend implements privately. It attaches and detaches argument arrays,
' runs the function for an Object result, updates through a delegate for a named client, and
' reports the function's info and environment.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.TrovisCore
Imports MIDETRA.DTM.PrivateFunctions

Public Interface IFunctionDepend
    Function AttachArgs() As IFunctionArgumentEx()
    Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx)

    Function Execute() As Object

    Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal astrClient As String) As Boolean

    Function GetFunctionInfo() As IDictionary

    ReadOnly Property Environment() As MIDETRA.DTM.PrivateFunctions.IAppEnvironment
End Interface
