' Wraps a dependency that resolves to a callable function and runs it for one call-context action,
' returning a Boolean, a string or an external GUI control. The constructors resolve the
' dependency through Resolve. Resolve either stores a CFunctionDepend, marks the wrapper empty for
' a null dependency or an empty string constant, or reports failure. Callers check IsExecutable
' before an Execute method: an empty wrapper succeeds without calling anything, while an
' unresolved one has no function. Each Execute method reports through abCalled whether a value of
' the expected type was actually obtained.
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core

Public Class CDependAction
    ''' <summary>
    ''' Direction arguments for ExecuteConversion.
    ''' </summary>
    Public Const RAWTODISPLAY As Boolean = True
    Public Const DISPLAYTORAW As Boolean = False
    Private m_FuncDepend As CFunctionDepend = Nothing
    ''' <summary>
    ''' True for a null dependency or an empty string constant. In that case IsExecutable is True
    ''' and the Execute methods return their default without calling a function.
    ''' </summary>
    Private m_bIsEmpty As Boolean = False
    Private m_Action As CCallContext.eAction = CCallContext.eAction.aaUnkown

    Private Structure TItem
        Public strFuncClass As String
        Public action As CCallContext.eAction

        Public Sub New(ByVal astrFuncClass As String, ByVal aAction As CCallContext.eAction)
            strFuncClass = astrFuncClass
            action = aAction
        End Sub
    End Structure

    ''' <summary>
    ''' Maps property names to the action passed to the function; lookup is an exact, case-sensitive
    ''' string match.
    ''' </summary>
    Private Shared m_gFunctions() As TItem = New TItem() { _
        New TItem("PreEdit", CCallContext.eAction.aaGUISetParam), _
        New TItem("PostEdit", CCallContext.eAction.aaGUISetParam), _
        New TItem("PreRead", CCallContext.eAction.aaReadDevice), _
        New TItem("PostRead", CCallContext.eAction.aaReadDevice), _
        New TItem("PreWrite", CCallContext.eAction.aaWriteDevice), _
        New TItem("PostWrite", CCallContext.eAction.aaWriteDevice)}

    ''' <summary>
    ''' Searches linearly in table order; any name not listed, including an empty string, gives
    ''' aaUnkown.
    ''' </summary>
    Private Function ToAction(ByVal astrFuncClass As String) As CCallContext.eAction
        For I As Integer = 0 To m_gFunctions.Length - 1
            If (m_gFunctions(I).strFuncClass = astrFuncClass) Then Return m_gFunctions(I).action
        Next I

        Return CCallContext.eAction.aaUnkown
    End Function

    ''' <summary>
    ''' Takes the function as given without resolving it. If aFuncDepend is Nothing, the wrapper is
    ''' neither empty nor executable.
    ''' </summary>
    Public Sub New(ByVal aFuncDepend As CFunctionDepend, ByVal aAction As CCallContext.eAction)
        m_bIsEmpty = False
        m_FuncDepend = aFuncDepend
        m_Action = aAction
    End Sub

    ''' <summary>
    ''' Here the action always comes from the property name. If resolution fails, only a trace error
    ''' is written and the object has no function, so IsExecutable returns False.
    ''' </summary>
    Public Sub New(ByVal aParamClass As CParameterClass, ByVal astrPropName As String, ByVal astrSource As String)
        m_Action = ToAction(astrPropName)
        If (Not Resolve(aParamClass)) Then CTraceLog.TraceError("{0}: dependence of {1} is not a function", astrSource, astrPropName)
    End Sub

    ''' <summary>
    ''' An explicit action wins; aaUnkown means derive it from the property name, so "PostRead"
    ''' gives aaReadDevice.
    ''' </summary>
    Public Sub New(ByVal aDepend As CProcessDepend, ByVal astrPropName As String, ByVal aAction As CCallContext.eAction, ByVal astrSource As String)
        If (aAction = CCallContext.eAction.aaUnkown) Then
            m_Action = ToAction(astrPropName)
        Else
            m_Action = aAction
        End If

        If (Not Resolve(aDepend)) Then CTraceLog.TraceError("{0}: dependence of {1} is not a function", astrSource, astrPropName)
    End Sub

    ''' <summary>
    ''' A parameter class that is itself the null or invalid exemplar fails outright. Otherwise only
    ''' its EditDepend is resolved further, and a null EditDepend counts as empty and succeeds.
    ''' </summary>
    Private Function Resolve(ByVal aParamClass As CParameterClass) As Boolean
        If (aParamClass Is Nothing OrElse aParamClass Is CNullDepend.Exemplar OrElse _
            aParamClass Is CInvalidDepend.Exemplar) Then Return False

        Dim depend As CProcessDepend = aParamClass.EditDepend
        If (depend Is CInvalidDepend.Exemplar) Then Return False
        Return Resolve(depend)
    End Function

    Private Function Resolve(ByVal aDepend As CProcessDepend) As Boolean
        If (aDepend Is CNullDepend.Exemplar) Then
            m_bIsEmpty = True
            Return True
        End If

        ' Resolve(Nothing) reduces the dependency to its final form before testing whether it is a
        ' function.
        Dim depend As CProcessDepend = aDepend.Resolve(Nothing)
        If (depend Is CInvalidDepend.Exemplar) Then Return False

        Dim funcDepend As CFunctionDepend = CFunctionDepend.TryCast(depend)

        If (funcDepend Is Nothing) Then
            ' A non-function is accepted only as a constant whose string value is empty; any other
            ' constant or dependency type fails.
            If (TypeOf depend Is CConstDepend AndAlso depend.ValueIfString = String.Empty) Then
                m_bIsEmpty = True
                m_FuncDepend = Nothing
                Return True
            Else
                Return False
            End If
        End If

        Try
            m_bIsEmpty = False
            m_FuncDepend = funcDepend
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public ReadOnly Property FunctionDepend() As CFunctionDepend
        Get
            Return m_FuncDepend
        End Get
    End Property

    ''' <summary>
    ''' The empty case is checked before the missing-function case, so an empty wrapper is
    ''' executable for any return types.
    ''' </summary>
    Public Function IsExecutable(ByVal aReturnTypes() As TypeCode) As Boolean
        If (m_bIsEmpty) Then Return True
        If (m_FuncDepend Is Nothing) Then Return False
        Return m_FuncDepend.IsExecutable(aReturnTypes)
    End Function

    Public Function IsExecutable(ByVal aReturnType As TypeCode) As Boolean
        Return IsExecutable(New TypeCode() {aReturnType})
    End Function

    ''' <summary>
    ''' Returns True with abCalled False when empty. Returns False with abCalled False when the
    ''' result is missing, not Boolean, or unreadable. m_FuncDepend is used without a check, so
    ''' IsExecutable must be True before calling.
    ''' </summary>
    Public Function ExecuteBool(ByRef abCalled As Boolean) As Boolean
        abCalled = False
        If (m_bIsEmpty) Then Return True

        Dim value As CProcessValue = m_FuncDepend.Execute(m_Action)

        If (value Is Nothing) OrElse _
            (value.DataType <> TypeCode.Boolean) Then
            Return False
        End If

        Dim bValue As Boolean = False

        If (Not value.GetValue(bValue)) Then Return False

        abCalled = True
        Return bValue
    End Function

    Public Function ExecuteString(ByRef abCalled As Boolean) As String
        abCalled = False
        If (m_bIsEmpty) Then Return String.Empty

        Dim value As CProcessValue = m_FuncDepend.Execute(m_Action)

        If (value Is Nothing) OrElse _
            (value.DataType <> TypeCode.String) Then
            Return String.Empty
        End If

        Dim strValue As String = String.Empty

        If (Not value.GetValue(strValue)) Then Return String.Empty

        abCalled = True
        Return strValue
    End Function

    Public Function ExecuteIGUI(ByRef abCalled As Boolean) As PrivateFunctions.IExternGUIControl
        abCalled = False
        If (m_bIsEmpty) Then Return Nothing

        Dim value As CProcessValue = m_FuncDepend.Execute(m_Action)

        If (value Is Nothing) OrElse _
            (value.DataType <> TypeCode.Object) Then
            Return Nothing
        End If

        Dim objValue As Object = Nothing

        If (Not value.GetValue(objValue)) Then Return Nothing

        ' abCalled becomes True once any Object value is read, even one that is not an
        ' IExternGUIControl; such a value returns Nothing.
        abCalled = True
        If (TypeOf objValue Is PrivateFunctions.IExternGUIControl) Then Return CType(objValue, PrivateFunctions.IExternGUIControl)
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the Execute methods, this calls GetValue directly with (direction, value) and does
    ''' not consult m_Action; without a function (an empty dependency) it gives an empty string.
    ''' Pass RAWTODISPLAY or DISPLAYTORAW as the direction. abCalled is left unchanged.
    ''' </summary>
    Public Function ExecuteConversion(ByVal abRawToDisplay As Boolean, ByVal aValue As CProcessValue, ByRef abCalled As Boolean) As String
        If (m_FuncDepend Is Nothing) Then Return String.Empty
        ' The function receives two arguments in this order: the direction as a Boolean wrapped in
        ' a CProcessValue, then a CProcessValue built from aValue.
        Dim value As CProcessValue = m_FuncDepend.GetValue(New CProcessValue() {New CProcessValue(CObj(abRawToDisplay)), New CProcessValue(aValue)})
        Return value.ToString()
    End Function
End Class
