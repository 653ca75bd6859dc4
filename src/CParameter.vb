' Models a process parameter whose metadata (State letters, unit, range, comment, display class,
' default) is looked up by name in an attached dependency record. Its view flags combine explicit
' tri-state overrides with fallbacks from that metadata and the tag state. Orders pass through a
' fixed sequence: ConfirmOrder decides whether to join and runs PreRead or PreWrite,
' OrderCompleted stores the error code and source, and ResponseOrder runs PostRead or PostWrite.
' ProtectedByEdit blocks reads across that sequence, and a communication reference list, once
' filled, replaces the own server key.
Option Explicit On 

Imports ICS.Libraries
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog

Public MustInherit Class CParameter
    Inherits CProcessTag
    Implements IGroupItemProperties

    ''' <summary>
    ''' Source for every property lookup; while it is Nothing, property values are empty, the class
    ''' is Nothing, actions return False and ResolveDepend reports no change.
    ''' </summary>
    Private m_Dependences As CTrovisDependRecord
    ''' <summary>
    ''' When set, SetValueModified routes writes through it; only the public constructor fills it
    ''' and m_EventLog.
    ''' </summary>
    Private m_Notify As IParameterNotify = Nothing
    ''' <summary>
    ''' Explicit tri-state view flags; a null flag makes the Is... properties fall back to State
    ''' letters or the tag state.
    ''' </summary>
    Private m_ViewProperties As New CParamProperties
    ''' <summary>
    ''' Nothing until the first AddComRefParam and again after ClearComRefParam, so a non-Nothing
    ''' list always holds at least one entry.
    ''' </summary>
    Private m_ComRefParams As CProcessObjectList = Nothing
    Private m_ParameterSource As ParameterSource = ParameterSource.Initial

    Private m_IconIndex As Integer = -1
    Private m_EventLog As IEventLog = Nothing
    Private m_ProtectedByEdit As Boolean = False
    ''' <summary>
    ''' Called at the end of ResolveDepend, after text, unit, range and class view properties are
    ''' updated.
    ''' </summary>
    Private m_OnResolveDepend As OnResolveDependDelegate = Nothing

    Public Delegate Sub OnResolveDependDelegate(ByVal aParameter As CParameter)

    ''' <summary>
    ''' Registered for the data-model context by BuildControlingParams; the communication list below
    ''' serves order handling.
    ''' </summary>
    Private Shared ReadOnly m_strProperties() As String = {"PreEdit", "PostEdit", "Conversion", "PARAMCLASS"}
    Private Shared ReadOnly m_strComProperties() As String = {"PreRead", "PostRead", "PreWrite", "PostWrite"}

    ''' <summary>
    ''' ccComplete counts as both the data-model and the communication context, ccUnknown as
    ''' neither.
    ''' </summary>
    Public Enum eControlingContext
        ccUnknown
        ccDataModel
        ccCommunication
        ccComplete
    End Enum
    ''' <summary>
    ''' Does not call Create on the view properties and leaves notify and event log as Nothing.
    ''' </summary>
    Protected Sub New(ByVal aTransId As IProcessTransId)
        MyBase.New(String.Empty, aTransId)
    End Sub
    ''' <summary>
    ''' aGlobalData must not be Nothing, as its notify sink and its environment's event log are read
    ''' here.
    ''' </summary>
    Public Sub New(ByVal astrName As String, ByVal aDataType As TypeCode, ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(astrName, aDataType)
        m_ViewProperties.Create()
        m_Notify = aGlobalData.ParameterNotify
        m_EventLog = aGlobalData.Environment.EventLog
    End Sub
    Public Shared Function IsDataModelContext(ByVal anContext As eControlingContext) As Boolean
        If anContext <> eControlingContext.ccComplete AndAlso anContext <> eControlingContext.ccDataModel Then
            Return False
        End If
        Return True
    End Function
    Public Shared Function IsCommunicationContext(ByVal anContext As eControlingContext) As Boolean
        If anContext <> eControlingContext.ccComplete AndAlso anContext <> eControlingContext.ccCommunication Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Runs the named dependency as a Boolean action in the given call context. False comes back
    ''' alike for a missing action, one not executable for Boolean, and one that returned False;
    ''' abCalled is passed through to ExecuteBool.
    ''' </summary>
    Private Overloads Function ExecuteBoolAction(ByVal astrPropName As String, _
                                                ByVal aAction As CCallContext.eAction, _
                                                ByRef abCalled As Boolean) As Boolean
        ' An empty action name, or no dependencies, returns False before any dependency lookup.
        If astrPropName = String.Empty OrElse m_Dependences Is Nothing Then
            Return False
        End If
        Dim DependRecord As CProcessDepend = m_Dependences.GetDepend(astrPropName)
        Dim DependAction As New CDependAction(DependRecord, astrPropName, aAction, Name)
        If Not DependAction.IsExecutable(TypeCode.Boolean) Then
            Return False
        End If
        Return DependAction.ExecuteBool(abCalled)
    End Function
    ''' <summary>
    ''' A non-null tri-state wins; otherwise the State letter decides, e.g. a null Readable flag
    ''' with State "RW" gives True.
    ''' </summary>
    Private Overloads Function IsEnabled(ByVal aTriState As ICS.Libraries.Core.CTriState, ByVal astrState As String) As Boolean
        If Not aTriState.IsNull Then Return aTriState.Equals(True)
        Return IsStateSet(astrState)
    End Function
    ''' <summary>
    ''' Nothing when there is no class or it cannot supply display values for the current Range; the
    ''' value array filled alongside is discarded.
    ''' </summary>
    Protected Function GetRawDispValues() As String()
        Dim Values() As CProcessValue = Nothing
        Dim strRawDispValues() As String = Nothing
        Dim apClass As CParameterClass = ParameterClass
        If apClass Is Nothing Then
            Return Nothing
        End If
        If apClass.GetRawDispValues(Range, Values, strRawDispValues) = False Then
            Return Nothing
        End If
        Return strRawDispValues
    End Function
    ''' <summary>
    ''' Empty values come back unconverted and values already of aDataType as they are; otherwise a
    ''' new value is built, e.g. a String request on an Int32 value.
    ''' </summary>
    Protected Function GetPropertyValue(ByVal astrPropName As String, ByVal aDataType As TypeCode) As ProcessModel.CProcessValue
        If m_Dependences Is Nothing Then
            Return CProcessValue.Empty
        End If
        Dim DependRecord As ProcessModel.CProcessDepend = m_Dependences.GetDepend(astrPropName)
        DependRecord = DependRecord.Resolve(Nothing)
        Dim val As ProcessModel.CProcessValue = DependRecord.Value
        If val.IsEmpty Then
            Return val
        End If
        If val.DataType = aDataType Then
            Return val
        End If
        Return New CProcessValue(val, aDataType)
    End Function

    ''' <summary>
    ''' Nothing when no dependencies exist or the PARAMCLASS lookup yields the invalid dependency
    ''' exemplar; otherwise the TryCast result.
    ''' </summary>
    Protected ReadOnly Property ParameterClass() As CParameterClass
        Get
            If m_Dependences Is Nothing Then
                Return Nothing
            End If
            Dim ClassDepend As ProcessModel.CProcessDepend = m_Dependences.GetDepend("PARAMCLASS")
            If ClassDepend Is CInvalidDepend.Exemplar Then
                Return Nothing
            End If
            Return CParameterClass.TryCast(ClassDepend)
        End Get
    End Property
    Protected ReadOnly Property IsControl() As Boolean
        Get
            Dim apClass As CParameterClass = ParameterClass
            If apClass Is Nothing Then
                Return False
            End If
            Return apClass.IsControl
        End Get
    End Property
    ''' <summary>
    ''' Returns the function dependency only when the PARAMCLASS action is executable with Object
    ''' type, else Nothing.
    ''' </summary>
    Protected Function GetExternalControlDepend() As CFunctionDepend
        Dim apClass As CParameterClass = ParameterClass
        Dim DependAction As New CDependAction(apClass, "PARAMCLASS", Name)
        If Not DependAction.IsExecutable(TypeCode.Object) Then
            Return Nothing
        End If
        Return DependAction.FunctionDepend
    End Function
    Protected Property ProtectedByEdit() As Boolean
        Get
            Return m_ProtectedByEdit
        End Get
        Set(ByVal Value As Boolean)
            m_ProtectedByEdit = Value
        End Set
    End Property
    Protected Overrides ReadOnly Property EventLog() As IEventLog
        Get
            Return m_EventLog
        End Get
    End Property

    Public WriteOnly Property Dependences() As CTrovisDependRecord
        Set(ByVal Value As CTrovisDependRecord)
            m_Dependences = Value
        End Set
    End Property

    Public WriteOnly Property OnResolveDepend() As OnResolveDependDelegate
        Set(ByVal Value As OnResolveDependDelegate)
            m_OnResolveDepend = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the sum of the counts AddParams reports, e.g. ccComplete adds both name lists,
    ''' ccUnknown adds none and returns 0.
    ''' </summary>
    Public Function BuildControlingParams(ByVal aParamList As CControlingParamList, ByVal anContext As eControlingContext) As Integer
        Dim nCount As Integer = 0
        If IsDataModelContext(anContext) Then
            nCount = aParamList.AddParams(m_strProperties, m_Dependences)
        End If
        If IsCommunicationContext(anContext) Then
            nCount += aParamList.AddParams(m_strComProperties, m_Dependences)
        End If
        Return nCount
    End Function
    Public Function GetPropertyValue(ByVal astrPropName As String) As ProcessModel.CProcessValue
        Return GetPropertyValue(astrPropName, DataType)
    End Function
    Public Function GetPropertyString(ByVal astrPropName As String) As String
        Return GetPropertyValue(astrPropName, TypeCode.String).ToString
    End Function
    ''' <summary>
    ''' #NDEF# marks an empty value or a missing class; otherwise the class formats aValue in the
    ''' context of this parameter.
    ''' </summary>
    Public Function GetClassDisplayValue(ByVal aValue As ProcessModel.CProcessValue) As String
        If aValue.IsEmpty Then Return "#NDEF#"
        Dim apClass As CParameterClass = ParameterClass
        If apClass Is Nothing Then Return "#NDEF#"
        Return apClass.Format(aValue, Me)
    End Function
    Public Function GetClassDisplayValue() As String
        Dim apClass As CParameterClass = ParameterClass
        If apClass Is Nothing Then Return "#NDEF#"
        Return apClass.Format(Me)
    End Function
    ''' <summary>
    ''' With a notify sink the sink decides how the value is stored; without one the value is set
    ''' directly with the second argument True.
    ''' </summary>
    Public Function SetValueModified(ByVal aValue As ProcessModel.CProcessValue) As Boolean
        If m_Notify Is Nothing Then Return SetValue(aValue, True)
        Return m_Notify.SetValue(Me, aValue)
    End Function

    ''' <summary>
    ''' Runs in the GUI set-parameter context; DoPostEdit works the same way with PostEdit.
    ''' </summary>
    Public Function DoPreEdit() As Boolean
        Dim bCalled As Boolean = False
        Return ExecuteBoolAction("PreEdit", CCallContext.eAction.aaGUISetParam, bCalled)
    End Function
    Public Function DoPostEdit() As Boolean
        Dim bCalled As Boolean = False
        Return ExecuteBoolAction("PostEdit", CCallContext.eAction.aaGUISetParam, bCalled)
    End Function
    ''' <summary>
    ''' True when every letter of astrStates occurs in State: Trim strips State letters from both
    ''' ends, so any foreign letter stops it and leaves text. E.g. "SJ" against "SJW" trims to ""
    ''' (True); against "S" it leaves "J" (False). The #NDEF# check keeps its letters from making N,
    ''' D, E and F count as set. An empty request is always True.
    ''' </summary>
    Public Function IsStateSet(ByVal astrStates As String) As Boolean
        If astrStates = String.Empty Then
            Return True
        End If
        Dim strState As String = GetPropertyString("State")
        If strState = "#NDEF#" Then
            Return False
        End If
        Dim strRemain As String = astrStates.Trim(strState.ToCharArray())
        Return (strRemain.Length = 0)
    End Function
    Public ReadOnly Property IsAction() As Boolean
        Get
            Return IsStateSet("A")
        End Get
    End Property
    Public ReadOnly Property IsCheckDevice() As Boolean
        Get
            Return IsStateSet("C")
        End Get
    End Property
    ''' <summary>
    ''' Needs both S and J, so every job, like every IsCheckVersion parameter, is also a status
    ''' parameter for ResponseOrder.
    ''' </summary>
    Public ReadOnly Property IsJob() As Boolean
        Get
            Return IsStateSet("SJ")
        End Get
    End Property
    Public ReadOnly Property IsCheckVersion() As Boolean
        Get
            Return IsStateSet("SV")
        End Get
    End Property
    Public ReadOnly Property IsStatus() As Boolean
        Get
            Return IsStateSet("S")
        End Get
    End Property
    Public ReadOnly Property IsKeepUnchanged() As Boolean
        Get
            Return IsStateSet("U")
        End Get
    End Property
    Public ReadOnly Property IsExecutable() As Boolean
        Get
            Return IsStateSet("X")
        End Get
    End Property
    ''' <summary>
    ''' Visible and Locked come only from the view properties, with no State fallback.
    ''' </summary>
    Public ReadOnly Property IsVisible() As Boolean Implements IGroupItemProperties.IsVisible
        Get
            Return m_ViewProperties.IsVisible()
        End Get
    End Property
    Public ReadOnly Property IsLocked() As Boolean Implements IGroupItemProperties.IsLocked
        Get
            Return m_ViewProperties.IsLocked()
        End Get
    End Property
    Public Overrides ReadOnly Property IsReadable() As Boolean Implements IGroupItemProperties.IsReadable
        Get
            Return IsEnabled(m_ViewProperties.Readable(), "R")
        End Get
    End Property
    Public Overrides ReadOnly Property IsWriteable() As Boolean Implements IGroupItemProperties.IsWriteable
        Get
            Return IsEnabled(m_ViewProperties.Writeable(), "W")
        End Get
    End Property
    Public ReadOnly Property IsModified() As Boolean
        Get
            Dim triState As ICS.Libraries.Core.CTriState = m_ViewProperties.Modified()
            If Not triState.IsNull Then Return triState.Equals(True)
            Return State.IsChanged
        End Get
    End Property
    ''' <summary>
    ''' Also True when the last order completion or post action left a failed error code.
    ''' </summary>
    Public ReadOnly Property IsInvalid() As Boolean
        Get
            If IsInvalidModified Then Return True
            Return m_ErrorCode.IsFailed
        End Get
    End Property
    Public ReadOnly Property IsInvalidModified() As Boolean
        Get
            Dim triState As ICS.Libraries.Core.CTriState = m_ViewProperties.Invalid()
            If Not triState.IsNull Then Return triState.Equals(True)
            Return State.IsViolated
        End Get
    End Property
    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
        m_ViewProperties.SetEnabled(astrProperty, abValue)
    End Sub
    ''' <summary>
    ''' The getter builds a new snapshot each call; changing its fields has no effect until it is
    ''' assigned back through the setter.
    ''' </summary>
    Public Property ArgProperties() As CArgProperties
        Get
            Dim aArgProperties As New CArgProperties
            aArgProperties.Visible = IsVisible
            aArgProperties.Locked = IsLocked
            aArgProperties.Readable = IsReadable
            aArgProperties.Writeable = IsWriteable
            aArgProperties.NonPersistent = IsNonPersistent
            aArgProperties.Invalid = IsInvalid
            aArgProperties.Modified = IsModified
            Return aArgProperties
        End Get
        Set(ByVal Value As CArgProperties)
            m_ViewProperties.SetEnabled(CParamProperties.eProperties.ptVisible, Value.Visible)
            m_ViewProperties.SetEnabled(CParamProperties.eProperties.ptLocked, Value.Locked)

            Dim strState As String = GetPropertyString("State")
            ' The third argument is the value the getter falls back to when the tri-state is
            ' null: the State letter for R, W and N (none in the undefined marker), and the tag
            ' state for Invalid and Modified. Visible and Locked have no such fallback.
            m_ViewProperties.SetXorEnabled(CParamProperties.eProperties.ptReadable, Value.Readable, strState.IndexOf("R") <> -1)
            m_ViewProperties.SetXorEnabled(CParamProperties.eProperties.ptWriteable, Value.Writeable, strState.IndexOf("W") <> -1)
            m_ViewProperties.SetXorEnabled(CParamProperties.eProperties.ptNonPersistent, Value.NonPersistent, IsStateSet("N"))

            Dim sState As CProcessTagState = State

            m_ViewProperties.SetXorEnabled(CParamProperties.eProperties.ptInvalid, Value.Invalid, sState.IsViolated)
            m_ViewProperties.SetXorEnabled(CParamProperties.eProperties.ptModified, Value.Modified, sState.IsChanged)
        End Set
    End Property
    ''' <summary>
    ''' Nothing from GetValue yields #NDEF#; any other value goes through the class formatter, which
    ''' also answers #NDEF# for an empty value or a missing class.
    ''' </summary>
    Public Overloads Function GetPersistentValue(ByVal aHistory As IProcessHistory) As String
        Dim aValue As CProcessValue = GetValue(String.Empty, aHistory)
        If aValue Is Nothing Then Return "#NDEF#"
        Return GetClassDisplayValue(aValue)
    End Function

    Public Property ParameterSource() As ParameterSource
        Get
            Return m_ParameterSource
        End Get
        Set(ByVal Value As ParameterSource)
            If m_ParameterSource <> Value Then
                m_ParameterSource = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing rather than #NDEF# when the Default value is empty.
    ''' </summary>
    Public Overridable ReadOnly Property DefaultValue() As String
        Get
            Dim aValue As CProcessValue = GetPropertyValue("Default", DataType)
            If aValue.IsEmpty Then Return Nothing
            Return GetClassDisplayValue(aValue)
        End Get
    End Property
    ''' <summary>
    ''' An empty string yields a new value built from DataType alone; without a class the result is
    ''' CProcessValue.Empty.
    ''' </summary>
    Public Overridable Function GetClassRawValue(ByVal astrValue As String) As CProcessValue
        If astrValue = String.Empty Then
            Return New CProcessValue(DataType)
        End If
        Dim apClass As CParameterClass = ParameterClass
        If apClass Is Nothing Then
            Return CProcessValue.Empty
        End If
        Return apClass.Parse(astrValue, Me)
    End Function
    ''' <summary>
    ''' Label and ShortName come from dependency properties, not from the tag's own Name.
    ''' </summary>
    Public Overridable ReadOnly Property Label() As String
        Get
            Return GetPropertyString("Name")
        End Get
    End Property
    Public Overridable ReadOnly Property ShortName() As String
        Get
            Return GetPropertyString("ShortName")
        End Get
    End Property
    ''' <summary>
    ''' A non-negative explicit index wins; assigning a negative number restores the class icon, and
    ''' -1 means none.
    ''' </summary>
    Public Overridable Property IconIndex() As Integer
        Get
            If m_IconIndex >= 0 Then
                Return m_IconIndex
            End If
            Dim apClass As CParameterClass = ParameterClass
            If apClass Is Nothing Then
                Return -1
            End If
            Return apClass.ValueIconIndex
        End Get
        Set(ByVal Value As Integer)
            m_IconIndex = Value
        End Set
    End Property
    Public Overridable ReadOnly Property IsNonPersistent() As Boolean
        Get
            Return IsEnabled(m_ViewProperties.NonPersistent(), "N")
        End Get
    End Property
    ''' <summary>
    ''' astrType is ignored; every key is read as a String property.
    ''' </summary>
    Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As ProcessModel.CProcessValue
        Return GetPropertyValue(astrKey, TypeCode.String)
    End Function

    ''' <summary>
    ''' Protected parameters refuse synchronous and read orders; otherwise synchronous orders are
    ''' accepted without running an action. Other reads run PreRead and writes PreWrite; an order
    ''' that is neither gets an empty action name and is refused. aOrder must be a COrder, or CType
    ''' throws.
    ''' </summary>
    Public Overrides Function ConfirmOrder(ByVal aOrder As ProcessModel.CProcessOrder, ByVal anPos As Integer) As Boolean

        ' Synchrone Aufträge, die der Parameter nicht filtern kann und den Modul ausführen, immer bestätigen
        ' Damit kann dann auch der Fehlerzustand des Moduls gelesen werden.
        If m_ProtectedByEdit Then
            If aOrder.IsSyncRegistered OrElse aOrder.IsRead Then
                Return False
            End If
        Else
            If aOrder.IsSyncRegistered Then
                Return True
            End If
        End If
        Dim strFunc As String = String.Empty
        If aOrder.IsRead Then
            strFunc = "PreRead"
        ElseIf aOrder.IsWrite Then
            strFunc = "PreWrite"
        End If
        Dim aCtrlOrder As COrder = CType(aOrder, COrder)
        Dim nAction As CCallContext.eAction = aCtrlOrder.CurrentAction
        Dim bCalled As Boolean = False
        Return ExecuteBoolAction(strFunc, nAction, bCalled)
    End Function
    Public Overrides Sub OrderCompleted(ByVal aOrder As CProcessOrder, ByVal anPos As Integer)
        ' A read on a protected parameter suspends its transaction, so this method and
        ' ResponseOrder both skip it, leaving error code and source unchanged.
        Dim aTransId As IProcessTransId = aOrder.GetTransId(anPos)
        If aOrder.IsRead AndAlso m_ProtectedByEdit Then
            aTransId.Suspend = True
        End If
        If aTransId.Suspend Then
            Return
        End If
        Dim aCtrlOrder As COrder = CType(aOrder, COrder)
        ' A successful non-optional value sets the source to Device; an optional one leaves the
        ' source as it was.
        m_ErrorCode = aCtrlOrder.GetErrorCode(anPos)
        If Not m_ErrorCode.IsFailed _
          AndAlso Not aCtrlOrder.IsOptionalValue(anPos) Then
            m_ParameterSource = ParameterSource.Device
        End If
    End Sub
    Public Overrides Sub ResponseOrder(ByVal aOrder As CProcessOrder, ByVal anPos As Integer)
        Dim aTransId As IProcessTransId = aOrder.GetTransId(anPos)
        If aTransId.Suspend Then
            Return
        End If
        Dim aCtrlOrder As COrder = CType(aOrder, COrder)
        Dim strFunc As String = String.Empty
        If aOrder.IsRead Then
            strFunc = "PostRead"
        ElseIf aOrder.IsWrite Then
            strFunc = "PostWrite"
        End If
        Dim nAction As CCallContext.eAction = aCtrlOrder.CurrentAction
        Dim bCalled As Boolean = False
        ' A False result, including a missing or non-executable post action, sets UnknownError
        ' only on status parameters; others keep the code from OrderCompleted.
        If Not ExecuteBoolAction(strFunc, nAction, bCalled) Then
            If Not IsStatus Then Return
            m_ErrorCode = ProcessModel.CProcessTagErrorCode.UnknownError
        End If
    End Sub

    ''' <summary>
    ''' Returns False with all outputs untouched when no dependencies exist; aNewValue is never
    ''' assigned. Range is parsed with ".." between bounds in the parameter's DataType, e.g.
    ''' "0..100".
    ''' </summary>
    Public Overrides Function ResolveDepend(ByRef aNewValue As CProcessValue, ByRef aNewRange As CProcessRange, ByRef astrNewUnit As String) As Boolean
        If m_Dependences Is Nothing Then
            Return False
        End If
        m_Text = GetPropertyString("Comment")
        astrNewUnit = GetPropertyString("Unit")
        Dim strRange As String = GetPropertyString("Range")
        aNewRange = CProcessRange.Parse(strRange, "..", DataType)
        Dim apClass As CParameterClass = ParameterClass
        If apClass IsNot Nothing Then
            apClass.ResolveViewProperties()
        End If
        If m_OnResolveDepend IsNot Nothing Then
            m_OnResolveDepend.Invoke(Me)
        End If
        Return True
    End Function
    Public ReadOnly Property Description() As String
        Get
            Return MyBase.Text
        End Get
    End Property
    ''' <summary>
    ''' Duplicates are not checked and the result is always True.
    ''' </summary>
    Public Function AddComRefParam(ByVal aParameter As CProcessTag) As Boolean
        If m_ComRefParams Is Nothing Then
            m_ComRefParams = New CProcessObjectList
        End If
        m_ComRefParams.Add(aParameter)
        Return True
    End Function
    ''' <summary>
    ''' Dropping the list makes ResolveServerKey fall back to the own server key.
    ''' </summary>
    Public Sub ClearComRefParam()
        If m_ComRefParams Is Nothing Then
            Return
        End If
        m_ComRefParams.Clear()
        m_ComRefParams = Nothing
    End Sub
    Public ReadOnly Property ComRefParamList() As CProcessTagList
        Get
            Dim aComList As New CProcessTagList
            If Not m_ComRefParams Is Nothing Then
                aComList.FromList(m_ComRefParams)
            End If
            Return aComList
        End Get
    End Property
    ''' <summary>
    ''' With references, the result is their server keys joined by commas in insertion order,
    ''' without the own key, e.g. keys A and B give "A,B". Each entry must be a CParameter or CType
    ''' throws.
    ''' </summary>
    Public Function ResolveServerKey() As String
        If m_ComRefParams Is Nothing Then
            Return m_TransId.ServerKey
        End If
        Dim strServerKeys As String = String.Empty
        Dim nPos As Integer
        For nPos = 0 To m_ComRefParams.Count - 1
            If nPos > 0 Then
                strServerKeys &= ","
            End If
            Dim aParameter As CParameter = CType(m_ComRefParams(nPos), CParameter)
            strServerKeys &= aParameter.TransId.ServerKey
        Next
        Return strServerKeys
    End Function

End Class
