' Wraps one parameter as a private-function argument whose value is the parameter's resolved
' server key, typed as a string. GetValue produces that string, the inherited Value exposes it,
' and FuncArgument wraps it in a CValueArgument. Dependences is Nothing, so
' CFunctionDepend.Serialize treats this object as a leaf argument. Parameters reports the wrapped
' parameter.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.TrovisCore


Public Class CCommDepend
    Inherits CProcessTagDepend
    Implements IPrivateFunctionArg

    Public Sub New(ByVal aParam As CParameter)
        MyBase.New(aParam)
    End Sub
    Protected Overrides Function GetValue() As CProcessValue
        ' The cast assumes the tag handed to the constructor was a CParameter.
        Dim aParam As CParameter = CType(m_ProcessTag, CParameter)
        Return New CProcessValue(aParam.ResolveServerKey, TypeCode.String)
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            ' A tag named "Valve1" gives "[Property]Valve1.comm".
            Return String.Format("[Property]{0}.comm", m_ProcessTag.Name)
        End Get
    End Property

    Public Overridable ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Return New CValueArgument(Value)
        End Get
    End Property

    Public ReadOnly Property Dependences() As ICS.Libraries.ProcessModel.CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
        Get
            Return New CParameter() {DirectCast(m_ProcessTag, CParameter)}
        End Get
    End Property

End Class
