' Exposes the name of the property that a depend refers to.
Imports ICS.Libraries.Core
Public Interface IViewPropertyDepend
    ReadOnly Property [Property]() As String

End Interface
