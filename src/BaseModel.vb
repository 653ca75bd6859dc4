' Two abstract bases are defined here. COrder holds a fixed-capacity order of transaction ids and
' values in parallel arrays, filled by AddTag or AddTagValue and then read or written by tag or by
' index. Per-call arguments (validation type, completion and private-function flags, progress) are
' built by PackTransArgs, read into fields by UnpackTransArgs and reset by ReleaseTransArgs.
' CModelDatabase creates its language table on first use and loads it from a language descriptor
' through Open or OpenLanguage, which only succeed while the database reports itself open.
Imports ICS.Libraries
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

Public MustInherit Class COrder
  Inherits ICS.Libraries.ProcessModel.CProcessOrder

  ' Function
  Protected MustOverride Function CreateUnmanagedProgress() As IWorkProgress
  Protected MustOverride Function GetProgressPhase( _
    ByVal aValidateType As eValidateType) As Integer

  Public MustOverride Function OverrideOnValidateFailed( _
    ByVal aParamList As CProcessTagList) As Boolean

  ' Properties
  Private Enum eProperty
    opIsComplete
    opIsPrivateFunc
  End Enum

  Public Enum eValidateType
    voNone
    voRead
    voWrite
  End Enum

  Private m_nCount As Integer = 0
  Private m_Properties As New CBitmask
  Private m_ValidateType As eValidateType = eValidateType.voNone
  Private m_nIdxTransIds As Integer = 0
  Private m_Progress As IWorkProgress = Nothing

  Protected m_TransIds() As IProcessTransId = Nothing
  Protected m_Values() As CProcessValue = Nothing
  Protected m_IsOptional As ArrayList = Nothing

  ' Initialization
  Private Sub New()
  End Sub

  ''' <summary>
  ''' In VB, ReDim with an upper bound gives nTagCount + 1 slots, so nTagCount = 3 lets Add accept
  ''' four entries before reporting the order full.
  ''' </summary>
  Sub New(ByVal nTagCount As Integer)
    ReDim m_TransIds(nTagCount)
    ReDim m_Values(nTagCount)
  End Sub

  ''' <summary>
  ''' Only capacity is taken from the source order: arrays sized from Length gain one slot (4
  ''' becomes 5), no entries are copied, and m_nCount starts at zero.
  ''' </summary>
  Protected Sub New(ByVal aOrder As COrder)
    MyBase.New(aOrder)
    ReDim m_TransIds(aOrder.m_TransIds.Length)
    ReDim m_Values(aOrder.m_Values.Length)
  End Sub


  '-----------------------------------------------------------------------------
  ' Order management
  '-----------------------------------------------------------------------------
  Private Function Add(ByVal aTag As CProcessTag) As Boolean
    ' Entries stay packed in slots 0 to m_nCount - 1 because the count advances only after both
    ' arrays are written; a full order or an invalid transaction id leaves everything unchanged.
    If m_nCount = m_TransIds.Length Then
      Return False
    End If
    If Not aTag.IsValidTransId Then
      Return False
    End If
    m_TransIds(m_nCount) = aTag.TransId
    m_Values(m_nCount) = aTag.Value
    m_nCount = m_nCount + 1
    Return True
  End Function

  ''' <summary>
  ''' Expects the layout produced by PackTransArgs. Element 0 is read without a length check, while
  ''' elements 1 to 3 are optional, and a missing or Nothing flag becomes False.
  ''' </summary>
  Protected Overrides Sub UnpackTransArgs(ByVal aTransArgs() As Object)
    Dim oItem As Object

    ' Unpack type of validation
    oItem = aTransArgs(0)
    If oItem Is Nothing Then
      m_ValidateType = eValidateType.voNone
    Else
      m_ValidateType = DirectCast(oItem, eValidateType)
    End If

    ' Unpack value of attribute "isComplete"
    Dim bIsComplete As Boolean = False
    If aTransArgs.Length > 1 Then
      oItem = aTransArgs(1)
      bIsComplete = (Not oItem Is Nothing AndAlso DirectCast(oItem, Boolean))
    End If
    m_Properties.Set(eProperty.opIsComplete, bIsComplete)

    ' Unpack value of attribute "isPrivateFunc"
    Dim bIsPrivateFunc As Boolean = False
    If aTransArgs.Length > 2 Then
      oItem = aTransArgs(2)
      bIsPrivateFunc = (Not oItem Is Nothing AndAlso DirectCast(oItem, Boolean))
    End If
    m_Properties.Set(eProperty.opIsPrivateFunc, bIsPrivateFunc)

    ' Unpack value of attribute "progress"
    ' Note: For 0110B compatibility reason, iWorkProgress can be nothing
    If aTransArgs.Length > 3 Then
      m_Progress = DirectCast(aTransArgs(3), IWorkProgress)
      If m_Progress Is Nothing Then
        ' A Nothing progress is replaced by the subclass's unmanaged one, so Phase can then be
        ' assigned without a null check.
        m_Progress = CreateUnmanagedProgress()
      End If
      m_Progress.Phase = GetProgressPhase(m_ValidateType)
    End If

  End Sub

  ''' <summary>
  ''' Undoes everything UnpackTransArgs set, so flags and progress do not leak into the next
  ''' transaction.
  ''' </summary>
  Protected Overrides Sub ReleaseTransArgs()
    m_Properties.Clear()
    m_ValidateType = eValidateType.voNone
    m_Progress = Nothing
  End Sub

  Protected Overrides Function AddTag(ByVal aTag As CProcessTag) As Boolean
    If aTag Is Nothing OrElse m_nCount = m_TransIds.Length Then Return False

    Dim bResult As Boolean
    ' Any tag that is not a CParameter makes DirectCast throw InvalidCastException.
    Dim param As CParameter = _
        DirectCast(aTag, CParameter) ' !!! required to access ComRefParamList
    Dim paramList As CProcessTagList = param.ComRefParamList

    ' Add the parameter itself
    bResult = Add(param)

    ' Add the ComRef parameters if the main parameter is not inserted
    ' because this parameter might have a ComRef attribute defined
    ' althouth the current request doesn't need the ComRef
    If Not bResult AndAlso paramList.Count > 0 Then
      bResult = True
    End If
    Dim n As Integer
    For n = 0 To paramList.Count - 1
      ' Uses non-short-circuit And, so every ComRef tag is still attempted after a failure.
      bResult = bResult And Add(paramList(n))
    Next n

    Return bResult
  End Function

  Protected Overrides Function AddTagValue(ByVal aTag As CProcessTag, _
        ByVal aValue As CProcessValue) As Boolean
    If Not Add(aTag) Then
      Return False
    End If
    ' Volontairement, on lance une exception en cas d'indice incorrect
    m_Values(m_nCount - 1) = aValue
    Return True
  End Function


  '-----------------------------------------------------------------------------
  ' COrder specific
  '-----------------------------------------------------------------------------
  Public Shared Function PackTransArgs(ByVal aValidate As COrder.eValidateType, _
                                       ByVal abIsComplete As Boolean, _
                                       ByVal abIsPrivFunc As Boolean, _
                                       ByVal aProgress As IWorkProgress) As Object()
    ' Four elements (indices 0 to 3) are created, in the order UnpackTransArgs reads them.
    Dim oTransArgs(3) As Object
    oTransArgs(0) = aValidate
    oTransArgs(1) = abIsComplete
    oTransArgs(2) = abIsPrivFunc
    oTransArgs(3) = aProgress
    Return (oTransArgs)
  End Function

  Public Shared Function GetValidateType( _
      ByVal aOrder As CProcessOrder) As eValidateType
    ' Every order that is not a read counts as a write, so voNone is never returned.
    If aOrder.IsRead Then
      Return eValidateType.voRead
    Else
      Return eValidateType.voWrite
    End If
  End Function

  Public ReadOnly Property IsComplete() As Boolean
    Get
      Return m_Properties.IsSet(eProperty.opIsComplete)
    End Get
  End Property

  Public ReadOnly Property IsPrivateFunc() As Boolean
    Get
      Return m_Properties.IsSet(eProperty.opIsPrivateFunc)
    End Get
  End Property

  Public Overloads ReadOnly Property IsSucceeded() As Boolean
    Get
      If Not MyBase.IsSucceeded OrElse Me.ErrorCode.IsFailed Then Return False
      Return True
    End Get
  End Property

  Public ReadOnly Property MustConfirm() As Boolean
    Get
      ' cf. drawing 0211E 2Trans Read Operation fonction
      If Me.ValidateType() = eValidateType.voNone AndAlso _
         Not Me.IsComplete AndAlso _
         Me.IsPrivateFunc Then
        Return False
      End If
      Return True
    End Get
  End Property

  Public ReadOnly Property ValidateType() As eValidateType
    Get
      Return m_ValidateType
    End Get
  End Property

  Public ReadOnly Property CurrentAction() As CCallContext.eAction
    Get
      If Me.ValidateType = eValidateType.voRead Then
        Return CCallContext.eAction.aaReadDevice
      ElseIf Me.ValidateType = eValidateType.voWrite Then
        Return CCallContext.eAction.aaWriteDevice
      Else
        ' Reached only for voNone.
        Return CCallContext.eAction.aaUnkown
      End If
    End Get
  End Property

  Public ReadOnly Property Progress() As IWorkProgress
    Get
      Return m_Progress
    End Get
  End Property

  '----------------
  ' optional value
  '----------------
  Public Function IsOptionalValue(ByVal anIndex As Integer) As Boolean
    ' The bound is array capacity, not Count, so an index between Count and capacity is still
    ' looked up.
    If anIndex >= m_Values.Length OrElse m_IsOptional Is Nothing Then Return False
    Return m_IsOptional.Contains(anIndex)
  End Function

  Public Sub SetOptionalValue(ByVal anIndex As Integer)
    If anIndex >= m_Values.Length Then Exit Sub
    If m_IsOptional Is Nothing Then
      m_IsOptional = New ArrayList
    End If
    ' Adding the same index twice stores a duplicate, which Contains still reports as True.
    m_IsOptional.Add(anIndex)
  End Sub

  Public Function IsValueChanged(ByVal anIndex As Integer, _
                                 ByVal aValue As CProcessValue) As Boolean
    If anIndex >= m_Values.Length Then Return False
    Return Not aValue.Equals(m_Values(anIndex))
  End Function

  Public Overrides Sub Clear()
    Dim n As Integer
    ' Only the used slots are nulled. The optional list is emptied but kept, and the count is
    ' reset after the base Clear runs.
    For n = 0 To Count - 1
      m_TransIds(n) = Nothing
      m_Values(n) = Nothing
    Next
    If Not m_IsOptional Is Nothing Then
      m_IsOptional.Clear()
    End If
    MyBase.Clear()
    m_nCount = 0
  End Sub

  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return m_nCount
    End Get
  End Property

  Public Overrides Function GetTransId(ByVal anIndex As Integer) As IProcessTransId
    ' An index at or past Count but within capacity returns the slot's content, which may be a
    ' stale or Nothing entry. Beyond capacity, the invalid-id constant is returned.
    If anIndex < m_TransIds.Length Then
      Return m_TransIds(anIndex)
    Else
      Return CProcessTag.cInvTransID
    End If
  End Function

  Public Overrides ReadOnly Property TransIdList() As CProcessTransIdList
    Get
      ' Passes the whole array with m_nCount, so only the first m_nCount ids belong to the order.
      Return New CProcessTransIdList(m_TransIds, m_nCount)
    End Get
  End Property

  Public Overrides Function RemoveTag(ByVal aTag As CProcessTag) As Boolean
    Dim nOrderIdx As Integer = Find(aTag)
    If nOrderIdx = -1 Then Return False

    Dim n As Integer
    ' Later entries shift down one place to keep the order packed. The last used slot keeps its
    ' old references until overwritten.
    For n = nOrderIdx To m_nCount - 2
      m_TransIds(n) = m_TransIds(n + 1)
      m_Values(n) = m_Values(n + 1)
    Next n
    m_nCount = m_nCount - 1
    Return True
  End Function

  Public Overrides Sub SuspendTag(ByVal aTag As CProcessTag, ByVal abSuspend As Boolean)
    Dim nOrderIdx As Integer = Find(aTag)
    If nOrderIdx = -1 Then Exit Sub
    ' Changes the suspend state on the stored transaction id object itself.
    m_TransIds(nOrderIdx).Suspend() = abSuspend
  End Sub

  Public Overrides Function ReadProcessValue(ByVal aTag As CProcessTag) As CProcessValue
    Dim nOrderIdx As Integer = 0
    Dim oTransId As IProcessTransId = aTag.TransId

    ' Linear search with IsEqual stops at the first match. If the loop runs out, nOrderIdx equals
    ' m_nCount, which marks "not found".
    For nOrderIdx = 0 To m_nCount - 1
      If oTransId.IsEqual(m_TransIds(nOrderIdx)) Then Exit For
    Next nOrderIdx

    If nOrderIdx = m_nCount Then
      Return CProcessValue.Empty
    Else
      Return m_Values(nOrderIdx)
    End If
  End Function

  Public Overrides Sub WriteProcessValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue)
    Dim nOrderIdx As Integer = 0
    Dim oTransId As IProcessTransId = aTag.TransId

    For nOrderIdx = 0 To m_nCount - 1
      If oTransId.IsEqual(m_TransIds(nOrderIdx)) Then Exit For
    Next nOrderIdx

    If nOrderIdx = m_nCount Then Exit Sub
    ' Stores a clone, unlike SetProcessValue and AddTagValue, which keep the given reference. An
    ' unknown tag is silently ignored.
    m_Values(nOrderIdx) = aValue.Clone
  End Sub
  ' Obsolete but required to overwrite 
  Public Overrides Function GetProcessValue(ByVal anIndex As Integer) As CProcessValue
    ' Index access is bounded by capacity only, so slots past Count may return Nothing.
    If anIndex < m_Values.Length Then
      Return m_Values(anIndex)
    End If
    Return CProcessValue.Empty
  End Function

  Public Overrides Sub SetProcessValue(ByVal anIndex As Integer, ByVal aValue As CProcessValue)
    If anIndex >= m_Values.Length Then Exit Sub
    m_Values(anIndex) = aValue
  End Sub

End Class


Public MustInherit Class CModelDatabase

  ' Functions

  Protected MustOverride Function CreateLanguageTable() As CLanguageTable

  Protected MustOverride Function GetLanguageDesc() As CLanguageDesc

  Public MustOverride ReadOnly Property IsOpen() As Boolean

  Public MustOverride ReadOnly Property Name() As String

  Public MustOverride Function GetTable(ByVal astrTableName As String) As CDatabaseTable

  Public MustOverride Function GetCommonTable(ByVal astrTableName As String) As CDatabaseTable

  Public MustOverride ReadOnly Property VersionRange() As CProcessRange

  ' Properties

  Private m_LanguageTable As CLanguageTable = Nothing

  '
  ' Initialisation
  '

  Public Sub New()
  End Sub

  Protected Function OpenLanguage(ByVal aLangDesc As CLanguageDesc, _
      ByVal astrLanguageId As String) As Boolean
    Dim bResult As Boolean
    ' The database must already be open and a descriptor supplied. The table is created once and
    ' reused for later language switches.
    If (Not IsOpen) OrElse (aLangDesc Is Nothing) Then Return False
    If m_LanguageTable Is Nothing Then
      m_LanguageTable = CreateLanguageTable()
    End If
    If Not aLangDesc.Open(astrLanguageId) Then Return False
    bResult = m_LanguageTable.Open(aLangDesc)
    ' The descriptor is closed right after the table loads, whether loading succeeded or not, so
    ' it is never left open.
    aLangDesc.Close()
    Return bResult
  End Function

  '
  ' Properties
  '

  Public ReadOnly Property LanguageTable() As CLanguageTable
    Get
      Return m_LanguageTable
    End Get
  End Property

  Public ReadOnly Property LanguageId() As String
    Get
      ' Empty until a language table has been created by a call to OpenLanguage.
      If m_LanguageTable Is Nothing Then Return String.Empty
      Return m_LanguageTable.LanguageId()
    End Get
  End Property

  '
  ' Methods
  '

  Public Overridable Function Open() As Boolean
    Dim oDescLanguage As CLanguageDesc = GetLanguageDesc()
    ' A database without a language descriptor opens successfully with no language loaded.
    If oDescLanguage Is Nothing Then Return True
    Return OpenLanguage(oDescLanguage, oDescLanguage.DefaultLanguageId)
  End Function

  Public Overridable Sub Close()
  End Sub

  Public Overridable Function OpenLanguage(ByVal astrLanguageId As String) As Boolean
    ' Unlike Open, a Nothing descriptor here makes the call return False.
    Return OpenLanguage(GetLanguageDesc(), astrLanguageId)
  End Function

End Class
