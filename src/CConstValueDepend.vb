' Holds a constant of any supported type as a private-function argument. Each constructor passes
' its value unchanged to CConstDepend. FuncArgument wraps a fresh GetValue result on every read.
' Dependences and Parameters are both Nothing, so Serialize treats the constant as a leaf argument
' with no parameters.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

Public Class CConstValueDepend
    Inherits CConstDepend
    Implements IPrivateFunctionArg

    Public Sub New(ByVal aValue As CVariantValue)
        MyBase.New(aValue)
    End Sub
    Public Sub New(ByVal aValue As CProcessValue)
        MyBase.New(aValue)
    End Sub

    Public Sub New(ByVal anValue As Integer)
        MyBase.New(anValue)
    End Sub
    Public Sub New(ByVal anValue As Long)
        MyBase.New(anValue)
    End Sub

    Public Sub New(ByVal afValue As Double)
        MyBase.New(afValue)
    End Sub

    Public Sub New(ByVal aValue As String)
        MyBase.New(aValue)
    End Sub

    Public Overridable ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Return New CValueArgument(GetValue())
        End Get
    End Property

    Public ReadOnly Property Dependences() As ICS.Libraries.ProcessModel.CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
        Get
            ' Constants contribute no parameters to CFunctionDepend.Parameters.
            Return Nothing
        End Get
    End Property

End Class
