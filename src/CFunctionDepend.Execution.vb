' Runs a parsed private function and exposes it through IFunctionDepend. GetValue and AttachArgs
' serialize the implicit constants followed by the explicit argument depends into one argument
' array. CallFunction and Parameters use only the explicit arguments. Each call passes the shared
' environment, stamped with the current action, and forwards any event the function reports to the
' notifier. Parse must have succeeded first, because most members dereference m_Function.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.TrovisCore
Imports MIDETRA.DTM.PrivateFunctions


Partial Public Class CFunctionDepend
    Inherits CDependFuncArg
    Implements IFunctionDepend

    ''' <summary>
    ''' Leaves the global data and notifier unset, so Environment, CallFunction and every
    ''' notification need a derived class to supply them.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public Sub New(ByVal aNotify As IFunctionNotify, ByVal aGlobalData As IMirrorGlobalData)
        m_GlobalData = aGlobalData
        m_FuncNotify = aNotify
    End Sub

    Private ReadOnly Property Environment() As CAppEnvironment
        Get
            Dim aCallCon As CCallContext = m_GlobalData.CallContext
            Dim aEnvironment As CAppEnvironment = m_GlobalData.Environment
            ' Changes the shared environment object on every read, so each caller sees the action
            ' current at that moment.
            aEnvironment.SetAction(CCallContext.GetAction(aCallCon.CurrentAction))
            Return aEnvironment
        End Get
    End Property

    Protected Overrides Function GetValue() As CProcessValue
        Dim aFuncArgs() As IPrivateFunctionArg = Nothing
        ' Argument or return-type failures give CProcessValue.Empty instead of raising.
        If Not Serialize(m_ArgDepend, m_ImplizitArgs, aFuncArgs) Then Return CProcessValue.Empty
        If Not IsExecutable(DataTypes) Then Return CProcessValue.Empty
        ' Starts at ftNothing; only an event the function reports leads to a notification.
        Dim nFuncEvent As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        Dim aResult As CProcessValue = m_Function.Execute(aFuncArgs, Environment, nFuncEvent)
        If nFuncEvent <> IFunctionNotify.ftEvent.ftNothing Then _
            m_FuncNotify.Notify(nFuncEvent)
        Return aResult
    End Function

    ''' <summary>
    ''' Needs exactly two values. They become constant implicit arguments placed ahead of the
    ''' explicit ones: values a and b with explicit x and y run as a, b, x, y.
    ''' </summary>
    Protected Overrides Function UnpackArgValues(ByVal argValues() As CProcessValue) As Boolean
        If argValues.Length <> 2 Then Return False
        ReDim m_ImplizitArgs(1)
        m_ImplizitArgs(0) = New CConstValueDepend(argValues(0))
        m_ImplizitArgs(1) = New CConstValueDepend(argValues(1))
        Return True
    End Function

    '/*************************************************************************
    '**  Methode     : CallFunction
    '**************************************************************************
    Protected Function CallFunction(ByVal apFunction As CPrivateFunction.PrivFuncDelegate, ByVal astrClient As String) As Boolean
        Dim aFuncArgs() As IPrivateFunctionArg = Nothing
        ' Implicit arguments are left out here, unlike in GetValue.
        If Not Serialize(m_ArgDepend, Nothing, aFuncArgs) Then Return False
        Dim nFuncEvent As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        ' Registers the client in the parameter history before the update runs.
        m_GlobalData.ParamHistory.Register(astrClient)
        ' Assigning to the function name sets the return value, and the notification below still
        ' runs afterwards.
        CallFunction = CPrivateFunction.Update(apFunction, aFuncArgs, Environment, nFuncEvent)
        If nFuncEvent <> IFunctionNotify.ftEvent.ftNothing Then _
            m_FuncNotify.Notify(nFuncEvent)
    End Function

    Public Shared Function [TryCast](ByVal aDepend As CProcessDepend) As CFunctionDepend
        ' A Nothing input also fails the TypeOf test and gives Nothing.
        If Not TypeOf aDepend Is CFunctionDepend Then Return Nothing
        Return DirectCast(aDepend, CFunctionDepend)
    End Function

    Public ReadOnly Property IsControl() As Boolean
        Get
            ' True only when a function is parsed and it can return an Object.
            If m_Function Is Nothing OrElse Not m_Function.IsExecutable(TypeCode.Object) Then Return False
            Return True
        End Get
    End Property

    Public Function IsExecutable(ByVal aReturnTypes() As TypeCode) As Boolean
        If m_Function.IsExecutable(aReturnTypes) Then Return True
        ' Logs the rejection so a silent Empty result can be traced.
        CTraceLog.TraceError("Invalid return type of function {0}", New Object() {m_Function.Name})
        Return False
    End Function

    Public Function Execute(ByVal aAction As CCallContext.eAction) As CProcessValue
        Dim aCallCon As CCallContext = m_GlobalData.CallContext
        ' The action is set only while Value is evaluated, then reset to aaUnkown.
        aCallCon.InterimsAction = aAction
        Dim aResult As CProcessValue = Value
        aCallCon.InterimsAction = CCallContext.eAction.aaUnkown
        Return aResult
    End Function

    ''' <summary>
    ''' "[FUNC]" followed by the function's name; requires a parsed function.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return String.Format("[FUNC]{0}", m_Function.Name)
        End Get
    End Property

    ''' <summary>
    ''' Gathers the explicit arguments' parameters, keeping the first occurrence of each and
    ''' dropping later duplicates found by Contains. Gives Nothing when there are no explicit
    ''' arguments or serialization fails.
    ''' </summary>
    Public Overrides ReadOnly Property Parameters() As CParameter()
        Get
            Dim aFuncArgs() As IPrivateFunctionArg = Nothing
            If Not Serialize(m_ArgDepend, Nothing, aFuncArgs) Then Return Nothing
            If aFuncArgs Is Nothing Then Return Nothing
            Dim aParamList As New ArrayList
            For nArg As Integer = 0 To aFuncArgs.Length - 1
                ' Widening is valid because IPrivateFunctionArg inherits IControlingDepend.
                Dim aControlDepend As IControlingDepend = aFuncArgs(nArg)
                Dim aParams() As CParameter = aControlDepend.Parameters
                If aParams IsNot Nothing Then
                    For nParam As Integer = 0 To aParams.Length - 1
                        If Not aParamList.Contains(aParams(nParam)) Then aParamList.Add(aParams(nParam))
                    Next
                End If
            Next
            Return DirectCast(aParamList.ToArray(GetType(CParameter)), CParameter())
        End Get
    End Property

    Private Function IFunctionDepend_AttachArgs() As IFunctionArgumentEx() Implements IFunctionDepend.AttachArgs
        Dim aFuncArgs() As IPrivateFunctionArg = Nothing
        If Not Serialize(m_ArgDepend, m_ImplizitArgs, aFuncArgs) Then Return Nothing
        ' Implicit arguments are attached along with the explicit ones, matching the order
        ' GetValue uses.
        Return CPrivateFunction.AttachArgs(aFuncArgs, m_GlobalData.Environment)
    End Function

    Private Sub IFunctionDepend_DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx) Implements IFunctionDepend.DetachArgs
        ' Detaching can report an event, which is forwarded like one raised during execution.
        Dim nFuncEvent As IFunctionNotify.ftEvent = CPrivateFunction.DetachArgs(aFuncArgs)
        If nFuncEvent <> IFunctionNotify.ftEvent.ftNothing Then _
            m_FuncNotify.Notify(nFuncEvent)
    End Sub

    Private Function IFunctionDepend_Execute() As Object Implements IFunctionDepend.Execute
        Dim aValue As CProcessValue = Execute(CCallContext.eAction.aaGetExtControl)
        ' Only Object-typed results are handed out; any other type gives Nothing.
        If aValue.DataType <> TypeCode.Object Then Return Nothing
        Dim aResult As Object = Nothing
        If Not aValue.GetValue(aResult) Then Return Nothing
        Return aResult
    End Function

    Private Function IFunctionDepend_Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal astrClient As String) As Boolean Implements IFunctionDepend.Update
        Return CallFunction(apUpdate, astrClient)
    End Function

    Private Function IFunctionDepend_GetFunctionInfo() As IDictionary Implements IFunctionDepend.GetFunctionInfo
        Dim aInfo As IDictionary = m_Function.GetFunctionInfo()
        ' Adds the application path to the information the function itself reports.
        aInfo.Add("AppPath", m_GlobalData.Environment.AppPath)
        Return aInfo
    End Function

    Private ReadOnly Property IFunctionDepend_Environment() As MIDETRA.DTM.PrivateFunctions.IAppEnvironment Implements IFunctionDepend.Environment
        Get
            Return m_GlobalData.Environment
        End Get
    End Property

End Class
