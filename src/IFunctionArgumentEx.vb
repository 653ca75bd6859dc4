' Extends IFunctionArgument with Attach, which takes a user level, and Detach, which returns an
' ftEvent.
Imports MIDETRA.DTM.PrivateFunctions
Public Interface IFunctionArgumentEx
    Inherits IFunctionArgument

    Sub Attach(ByVal anUserLevel As Integer)
    Function Detach() As IFunctionNotify.ftEvent
End Interface
