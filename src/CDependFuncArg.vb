' Base for depends that can act as private-function arguments. FuncArgument returns Nothing for an
' empty or Object-typed value, which CFunctionDepend.Serialize rejects as an invalid parameter.
' Dependences and Parameters default to Nothing; subclasses override them.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel


Public Class CDependFuncArg
    Inherits CProcessDepend
    Implements IPrivateFunctionArg
    Public Sub New()
    End Sub
    Public Overridable ReadOnly Property IsValidArgument() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overridable ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Dim aValue As CProcessValue = GetValue()
            ' Object-typed values are excluded here; CFunctionDepend passes them out only through
            ' IFunctionDepend.Execute.
            If aValue.IsEmpty OrElse aValue.DataType = TypeCode.Object Then Return Nothing
            Return New CValueArgument(aValue)
        End Get
    End Property

    Public Overridable ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
        Get
            Return Nothing
        End Get
    End Property
End Class
