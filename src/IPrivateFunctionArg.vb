' Private-function argument contract. When Dependences is Nothing, FuncArgument supplies the
' argument; otherwise CFunctionDepend.Serialize flattens the returned table in place.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions
Public Interface IPrivateFunctionArg
    Inherits IControlingDepend
    ReadOnly Property FuncArgument() As IFunctionArgumentEx
    ReadOnly Property Dependences() As CProcessDependTable

End Interface
