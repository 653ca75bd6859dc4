' Exposes a depend's parameters, which CControlingParamList.AddParams and
' CFunctionDepend.Parameters gather.
Imports ICS.Libraries.Core
Public Interface IControlingDepend
    ReadOnly Property Parameters() As CParameter()
End Interface
