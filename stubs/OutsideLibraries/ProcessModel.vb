' A small stand-in for the outside library ICS.Libraries.ProcessModel: tags, tag lists, keys,
' blocks, groups, orders, transaction ids, trigger, history, mirror global data and the
' descriptor bases. Only the members the project and its host call are here.

Imports ICS.Libraries.EventLog

Namespace ICS.Libraries.ProcessModel

#Region "tags"

    ''' <summary>
    ''' The state of a tag: IsChanged is set by SetValue(…, True) and reset by SetValue(…, False);
    ''' IsViolated means the value lies outside the tag's range.
    ''' </summary>
    Public Structure CProcessTagState
        Private m_bChanged As Boolean
        Private m_bViolated As Boolean

        Friend Sub New(ByVal abChanged As Boolean, ByVal abViolated As Boolean)
            m_bChanged = abChanged
            m_bViolated = abViolated
        End Sub

        Public ReadOnly Property IsChanged() As Boolean
            Get
                Return m_bChanged
            End Get
        End Property

        Public ReadOnly Property IsViolated() As Boolean
            Get
                Return m_bViolated
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The result of an order for one tag. The default value is "no error"; every category
    ''' (command, communication, device) implies IsFailed. UnknownError is failed without a
    ''' category.
    ''' </summary>
    Public Structure CProcessTagErrorCode
        Private Const cFailed As Integer = 1
        Private Const cCommand As Integer = 2
        Private Const cCommunication As Integer = 4
        Private Const cDevice As Integer = 8

        Public Shared ReadOnly UnknownError As New CProcessTagErrorCode(cFailed)
        Public Shared ReadOnly CommandError As New CProcessTagErrorCode(cFailed Or cCommand)
        Public Shared ReadOnly CommunicationError As New CProcessTagErrorCode(cFailed Or cCommunication)
        Public Shared ReadOnly DeviceError As New CProcessTagErrorCode(cFailed Or cDevice)

        Private m_nFlags As Integer

        Private Sub New(ByVal anFlags As Integer)
            m_nFlags = anFlags
        End Sub

        Public ReadOnly Property IsFailed() As Boolean
            Get
                Return (m_nFlags And cFailed) <> 0
            End Get
        End Property

        Public ReadOnly Property IsCommandError() As Boolean
            Get
                Return (m_nFlags And cCommand) <> 0
            End Get
        End Property

        Public ReadOnly Property IsCommunicationError() As Boolean
            Get
                Return (m_nFlags And cCommunication) <> 0
            End Get
        End Property

        Public ReadOnly Property IsDeviceError() As Boolean
            Get
                Return (m_nFlags And cDevice) <> 0
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' A process tag: a named value of one data type with a range, a text, a unit and a
    ''' transaction id. The value is CProcessValue.Empty until it is set; the range starts empty
    ''' and the transaction id starts as cInvTransID.
    ''' </summary>
    Public MustInherit Class CProcessTag

        Public Shared ReadOnly cInvTransID As IProcessTransId = CProcessTransId.cInvalid

        Protected m_ErrorCode As CProcessTagErrorCode
        Protected m_Text As String = String.Empty
        Protected m_TransId As IProcessTransId = cInvTransID

        Private m_strName As String
        Private m_DataType As TypeCode = TypeCode.Empty
        Private m_Range As CProcessRange = New CProcessRange()
        Private m_Value As CProcessValue = CProcessValue.Empty
        Private m_strUnit As String = String.Empty
        Private m_bChanged As Boolean = False

        Protected Sub New(ByVal astrName As String, ByVal aTransId As IProcessTransId)
            m_strName = astrName
            m_TransId = aTransId
        End Sub

        Protected Sub New(ByVal astrName As String, ByVal aDataType As TypeCode)
            m_strName = astrName
            m_DataType = aDataType
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_strName
            End Get
        End Property

        Public ReadOnly Property DataType() As TypeCode
            Get
                Return m_DataType
            End Get
        End Property

        Public Property Range() As CProcessRange
            Get
                Return m_Range
            End Get
            Set(ByVal Value As CProcessRange)
                m_Range = Value
            End Set
        End Property

        Public ReadOnly Property Value() As CProcessValue
            Get
                Return m_Value
            End Get
        End Property

        Public Property Text() As String
            Get
                Return m_Text
            End Get
            Set(ByVal Value As String)
                m_Text = Value
            End Set
        End Property

        Public Property Unit() As String
            Get
                Return m_strUnit
            End Get
            Set(ByVal Value As String)
                m_strUnit = Value
            End Set
        End Property

        ''' <summary>
        ''' IsViolated is computed on every read: a value that is set and lies outside a
        ''' non-empty range.
        ''' </summary>
        Public ReadOnly Property State() As CProcessTagState
            Get
                Dim bViolated As Boolean = Not m_Value.IsEmpty AndAlso Not m_Range.IsEmpty _
                    AndAlso Not m_Range.IsBetween(m_Value)
                Return New CProcessTagState(m_bChanged, bViolated)
            End Get
        End Property

        Public ReadOnly Property ErrorCode() As CProcessTagErrorCode
            Get
                Return m_ErrorCode
            End Get
        End Property

        Public Property TransId() As IProcessTransId
            Get
                Return m_TransId
            End Get
            Set(ByVal Value As IProcessTransId)
                m_TransId = Value
            End Set
        End Property

        Public ReadOnly Property IsValidTransId() As Boolean
            Get
                Return m_TransId.IsValid
            End Get
        End Property

        Public Overridable ReadOnly Property IsReadable() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property IsWriteable() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overridable ReadOnly Property EventLog() As IEventLog
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Stores aValue converted to DataType (a tag without a data type keeps the value's
        ''' type) and sets IsChanged to abModified. Returns False, storing nothing, when a
        ''' non-empty value cannot be converted.
        ''' </summary>
        Public Function SetValue(ByVal aValue As CProcessValue, ByVal abModified As Boolean) As Boolean
            Dim newValue As CProcessValue = aValue
            If m_DataType <> TypeCode.Empty AndAlso aValue.DataType <> m_DataType Then
                newValue = New CProcessValue(aValue, m_DataType)
                If newValue.IsEmpty AndAlso Not aValue.IsEmpty Then Return False
            End If
            m_Value = newValue
            m_bChanged = abModified
            Return True
        End Function

        ''' <summary>
        ''' The stand-in keeps no history: the current value is returned for every client.
        ''' </summary>
        Public Function GetValue(ByVal astrClient As String, ByVal aHistory As IProcessHistory) As CProcessValue
            Return m_Value
        End Function

        Public Overridable Function ConfirmOrder(ByVal aOrder As CProcessOrder, ByVal anPos As Integer) As Boolean
            Return True
        End Function

        Public Overridable Sub OrderCompleted(ByVal aOrder As CProcessOrder, ByVal anPos As Integer)
        End Sub

        Public Overridable Sub ResponseOrder(ByVal aOrder As CProcessOrder, ByVal anPos As Integer)
        End Sub

        ''' <summary>
        ''' The base has no dependences to resolve: False, and the ByRef arguments stay as they
        ''' are.
        ''' </summary>
        Public Overridable Function ResolveDepend(ByRef aNewValue As CProcessValue, ByRef aNewRange As CProcessRange, ByRef astrNewUnit As String) As Boolean
            Return False
        End Function

    End Class

    ''' <summary>
    ''' A list of tags in the order they were added.
    ''' </summary>
    Public Class CProcessTagList
        Private m_List As New ArrayList

        Public Sub New()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CProcessTag
            Get
                Return CType(m_List(anIndex), CProcessTag)
            End Get
        End Property

        ''' <summary>
        ''' Appends the entries of aList in order.
        ''' </summary>
        Public Sub FromList(ByVal aList As CProcessObjectList)
            For n As Integer = 0 To aList.Count - 1
                m_List.Add(CType(aList(n), CProcessTag))
            Next
        End Sub

        ''' <summary>
        ''' Empties the list and reserves anCapacity entries; abFill True fills them with
        ''' Nothing, False leaves Count at 0 so that Add starts at index 0.
        ''' </summary>
        Public Sub Alloc(ByVal anCapacity As Integer, ByVal abFill As Boolean)
            m_List.Clear()
            m_List.Capacity = anCapacity
            If abFill Then
                For n As Integer = 0 To anCapacity - 1
                    m_List.Add(Nothing)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Appends aTag and returns its index.
        ''' </summary>
        Public Function Add(ByVal aTag As CProcessTag) As Integer
            Return m_List.Add(aTag)
        End Function
    End Class

    ''' <summary>
    ''' A plain list of objects.
    ''' </summary>
    Public Class CProcessObjectList
        Private m_List As New ArrayList

        Public Sub New()
        End Sub

        Public Sub Add(ByVal aObject As Object)
            m_List.Add(aObject)
        End Sub

        Public Sub Clear()
            m_List.Clear()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As Object
            Get
                Return m_List(anIndex)
            End Get
        End Property
    End Class

#End Region

#Region "blocks"

    ''' <summary>
    ''' The key of a block or group: (name, id, ref). NameId is the name, or "name.id" when an
    ''' id is given, and Key is NameId; lookups compare Key ordinally. The ref is not part of the
    ''' key.
    ''' </summary>
    Public Class CProcessKey
        Public Shared ReadOnly cEmptyKey As New CProcessKey(String.Empty)

        Private m_strName As String
        Private m_strId As String

        Public Sub New(ByVal astrName As String)
            m_strName = astrName
            m_strId = String.Empty
        End Sub

        Public Sub New(ByVal astrName As String, ByVal astrId As String, ByVal astrRef As String)
            m_strName = astrName
            m_strId = astrId
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_strName
            End Get
        End Property

        Public ReadOnly Property NameId() As String
            Get
                If m_strId = String.Empty Then Return m_strName
                Return m_strName & "." & m_strId
            End Get
        End Property

        Public ReadOnly Property Key() As String
            Get
                Return NameId
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A block: a keyed list of tags, with named aspects that select some of them. The copy
    ''' constructor shares the key, the tags and the aspects.
    ''' </summary>
    Public MustInherit Class CProcessBlock
        Private m_Key As CProcessKey
        Private m_Tags As CProcessTagList
        Private m_Aspects As Hashtable

        Protected Sub New()
            Me.New(CProcessKey.cEmptyKey)
        End Sub

        Protected Sub New(ByVal aKey As CProcessKey)
            m_Key = aKey
            m_Tags = New CProcessTagList
            m_Aspects = New Hashtable
        End Sub

        Protected Sub New(ByVal aBlock As CProcessBlock)
            m_Key = aBlock.m_Key
            m_Tags = aBlock.m_Tags
            m_Aspects = aBlock.m_Aspects
        End Sub

        Public ReadOnly Property Key() As CProcessKey
            Get
                Return m_Key
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_Key.Name
            End Get
        End Property

        Public ReadOnly Property Tags() As CProcessTagList
            Get
                Return m_Tags
            End Get
        End Property

        Protected Overridable ReadOnly Property EventLog() As IEventLog
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The index of the first tag named astrName, or -1.
        ''' </summary>
        Public Function FindTag(ByVal astrName As String) As Integer
            For n As Integer = 0 To m_Tags.Count - 1
                If m_Tags(n).Name = astrName Then Return n
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The tag named astrName, or Nothing.
        ''' </summary>
        Public Function GetTag(ByVal astrName As String) As CProcessTag
            Dim n As Integer = FindTag(astrName)
            If n = -1 Then Return Nothing
            Return m_Tags(n)
        End Function

        ''' <summary>
        ''' The tags of an aspect; an unknown aspect gives a new empty list.
        ''' </summary>
        Public Function GetAspectTags(ByVal astrAspect As String) As CProcessTagList
            Dim aTags As CProcessTagList = CType(m_Aspects(astrAspect), CProcessTagList)
            If aTags Is Nothing Then Return New CProcessTagList
            Return aTags
        End Function

        ''' <summary>
        ''' Appends aTag; False, and nothing added, when a tag of that name is there already.
        ''' </summary>
        Public Function AddTag(ByVal aTag As CProcessTag) As Boolean
            If FindTag(aTag.Name) <> -1 Then Return False
            m_Tags.Add(aTag)
            Return True
        End Function

        ''' <summary>
        ''' Sets the list GetAspectTags returns for astrAspect.
        ''' </summary>
        Public Sub SetAspect(ByVal astrAspect As String, ByVal aTags As CProcessTagList)
            m_Aspects(astrAspect) = aTags
        End Sub
    End Class

    ''' <summary>
    ''' A list of blocks in the order they were added.
    ''' </summary>
    Public Class CProcessBlockList
        Private m_List As New ArrayList

        Public Sub New()
        End Sub

        Public Sub Add(ByVal aBlock As CProcessBlock)
            m_List.Add(aBlock)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CProcessBlock
            Get
                Return CType(m_List(anIndex), CProcessBlock)
            End Get
        End Property

        ''' <summary>
        ''' The first block whose Key.Key equals aKey.Key, or Nothing.
        ''' </summary>
        Public Function GetBlock(ByVal aKey As CProcessKey) As CProcessBlock
            For n As Integer = 0 To m_List.Count - 1
                If Item(n).Key.Key = aKey.Key Then Return Item(n)
            Next
            Return Nothing
        End Function
    End Class

#End Region

#Region "groups"

    ''' <summary>
    ''' A group: an id, the blocks it shows and its child groups. Create takes the pool of all
    ''' blocks and runs Init; AddChild attaches a child. The copy constructor shares the id, the
    ''' blocks and the children.
    ''' </summary>
    Public MustInherit Class CProcessGroup
        Protected m_Blocks As CProcessBlockList = New CProcessBlockList

        Private m_strId As String = String.Empty
        Private m_Children As New ArrayList
        Private m_BlockPool As CProcessBlockList = Nothing

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal aGroup As CProcessGroup)
            m_strId = aGroup.m_strId
            m_Blocks = aGroup.m_Blocks
            m_Children = aGroup.m_Children
            m_BlockPool = aGroup.m_BlockPool
        End Sub

        Public ReadOnly Property Id() As String
            Get
                Return m_strId
            End Get
        End Property

        Public ReadOnly Property Blocks() As CProcessBlockList
            Get
                Return m_Blocks
            End Get
        End Property

        Public ReadOnly Property ChildCount() As Integer
            Get
                Return m_Children.Count
            End Get
        End Property

        Public Function GetChild(ByVal anIndex As Integer) As CProcessGroup
            Return CType(m_Children(anIndex), CProcessGroup)
        End Function

        Protected Overridable ReadOnly Property EventLog() As IEventLog
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Keeps aBlocks as the pool the group's blocks are taken from and returns
        ''' Init(aGroupDesc).
        ''' </summary>
        Public Function Create(ByVal aGroupDesc As CProcessGroupDesc, ByVal aBlocks As CProcessBlockList) As Boolean
            m_BlockPool = aBlocks
            Return Init(aGroupDesc)
        End Function

        Public Sub AddChild(ByVal aChild As CProcessGroup)
            m_Children.Add(aChild)
        End Sub

        ''' <summary>
        ''' Takes the id from the descriptor's group and looks its blocks up by name in the pool.
        ''' A name missing from the pool gives False and leaves the blocks as they were. The
        ''' children and the descriptor's opened group are left alone.
        ''' </summary>
        Protected Overridable Function Init(ByVal aGroupDesc As CProcessGroupDesc) As Boolean
            m_strId = aGroupDesc.GroupID
            Dim aBlocks As New CProcessBlockList
            For n As Integer = 0 To aGroupDesc.BlockCount - 1
                Dim aBlock As CProcessBlock = m_BlockPool.GetBlock(New CProcessKey(aGroupDesc.GetBlockName(n)))
                If aBlock Is Nothing Then Return False
                aBlocks.Add(aBlock)
            Next
            m_Blocks = aBlocks
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A list of groups in the order they were added.
    ''' </summary>
    Public Class CProcessGroupList
        Private m_List As New ArrayList

        Public Sub New()
        End Sub

        Public Sub Add(ByVal aGroup As CProcessGroup)
            m_List.Add(aGroup)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CProcessGroup
            Get
                Return CType(m_List(anIndex), CProcessGroup)
            End Get
        End Property

        ''' <summary>
        ''' The first group of the list whose Id equals aKey.Key, or Nothing. Children are not
        ''' searched: the list holds every group.
        ''' </summary>
        Public Function GetGroup(ByVal aKey As CProcessKey) As CProcessGroup
            For n As Integer = 0 To m_List.Count - 1
                If Item(n).Id = aKey.Key Then Return Item(n)
            Next
            Return Nothing
        End Function
    End Class

#End Region

#Region "orders and transaction ids"

    ''' <summary>
    ''' A request to the device for a number of tags. The subclass holds the slots; the base
    ''' keeps the direction (read, write or neither), the sync registration, the order's error
    ''' code and one error code per slot, which a subclass sets through the Protected setters.
    ''' </summary>
    Public MustInherit Class CProcessOrder
        Private m_bRead As Boolean = False
        Private m_bWrite As Boolean = False
        Private m_bSyncRegistered As Boolean = False
        Private m_ErrorCode As CProcessTagErrorCode
        Private m_SlotErrorCodes As New Hashtable

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Takes over the direction and the sync registration of aOrder, not its error codes.
        ''' </summary>
        Protected Sub New(ByVal aOrder As CProcessOrder)
            m_bRead = aOrder.m_bRead
            m_bWrite = aOrder.m_bWrite
            m_bSyncRegistered = aOrder.m_bSyncRegistered
        End Sub

        Protected MustOverride Sub UnpackTransArgs(ByVal aTransArgs() As Object)
        Protected MustOverride Sub ReleaseTransArgs()
        Protected MustOverride Function AddTag(ByVal aTag As CProcessTag) As Boolean
        Protected MustOverride Function AddTagValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue) As Boolean

        Public MustOverride ReadOnly Property Count() As Integer
        Public MustOverride Function GetTransId(ByVal anIndex As Integer) As IProcessTransId
        Public MustOverride ReadOnly Property TransIdList() As CProcessTransIdList
        Public MustOverride Function RemoveTag(ByVal aTag As CProcessTag) As Boolean
        Public MustOverride Sub SuspendTag(ByVal aTag As CProcessTag, ByVal abSuspend As Boolean)
        Public MustOverride Function ReadProcessValue(ByVal aTag As CProcessTag) As CProcessValue
        Public MustOverride Sub WriteProcessValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue)
        Public MustOverride Function GetProcessValue(ByVal anIndex As Integer) As CProcessValue
        Public MustOverride Sub SetProcessValue(ByVal anIndex As Integer, ByVal aValue As CProcessValue)

        ''' <summary>
        ''' Resets the order's error code and the per-slot error codes. The direction and the
        ''' sync registration stay.
        ''' </summary>
        Public Overridable Sub Clear()
            m_ErrorCode = New CProcessTagErrorCode
            m_SlotErrorCodes.Clear()
        End Sub

        ''' <summary>
        ''' Setting True clears IsWrite; both may be False.
        ''' </summary>
        Public Property IsRead() As Boolean
            Get
                Return m_bRead
            End Get
            Protected Set(ByVal Value As Boolean)
                m_bRead = Value
                If Value Then m_bWrite = False
            End Set
        End Property

        ''' <summary>
        ''' Setting True clears IsRead; both may be False.
        ''' </summary>
        Public Property IsWrite() As Boolean
            Get
                Return m_bWrite
            End Get
            Protected Set(ByVal Value As Boolean)
                m_bWrite = Value
                If Value Then m_bRead = False
            End Set
        End Property

        Public Property IsSyncRegistered() As Boolean
            Get
                Return m_bSyncRegistered
            End Get
            Protected Set(ByVal Value As Boolean)
                m_bSyncRegistered = Value
            End Set
        End Property

        Public Property ErrorCode() As CProcessTagErrorCode
            Get
                Return m_ErrorCode
            End Get
            Protected Set(ByVal Value As CProcessTagErrorCode)
                m_ErrorCode = Value
            End Set
        End Property

        ''' <summary>
        ''' True when no slot below Count has a failed error code. The order's own ErrorCode is
        ''' not part of it.
        ''' </summary>
        Public ReadOnly Property IsSucceeded() As Boolean
            Get
                For n As Integer = 0 To Count - 1
                    If GetErrorCode(n).IsFailed Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The error code of slot anPos; "no error" when none was set.
        ''' </summary>
        Public Function GetErrorCode(ByVal anPos As Integer) As CProcessTagErrorCode
            If m_SlotErrorCodes.Contains(anPos) Then
                Return CType(m_SlotErrorCodes(anPos), CProcessTagErrorCode)
            End If
            Return New CProcessTagErrorCode
        End Function

        Protected Sub SetErrorCode(ByVal anPos As Integer, ByVal aErrorCode As CProcessTagErrorCode)
            m_SlotErrorCodes(anPos) = aErrorCode
        End Sub

        ''' <summary>
        ''' The first slot below Count whose transaction id equals aTag's, or -1.
        ''' </summary>
        Public Function Find(ByVal aTag As CProcessTag) As Integer
            For n As Integer = 0 To Count - 1
                If GetTransId(n).IsEqual(aTag.TransId) Then Return n
            Next
            Return -1
        End Function
    End Class

    ''' <summary>
    ''' The id under which a tag is exchanged with the device.
    ''' </summary>
    Public Interface IProcessTransId
        ReadOnly Property MirrorId() As Integer
        Property Suspend() As Boolean
        ReadOnly Property IsValid() As Boolean
        Property ServerKey() As String
        Function IsEqual(ByVal aTransId As IProcessTransId) As Boolean
        Function Clone() As IProcessTransId
    End Interface

    ''' <summary>
    ''' A transaction id made of a mirror id; -1 (cInvalid) is the invalid id.
    ''' </summary>
    Public Class CProcessTransId
        Implements IProcessTransId

        Public Shared ReadOnly cInvalid As New CProcessTransId(-1)

        ''' <summary>
        ''' The last mirror id handed out; subclasses count it up.
        ''' </summary>
        Protected Shared m_MaxMirrorId As Integer = 0

        Private m_nMirrorId As Integer
        Private m_bSuspend As Boolean = False
        Private m_strServerKey As String = String.Empty

        Public Sub New(ByVal anMirrorId As Integer)
            m_nMirrorId = anMirrorId
        End Sub

        ''' <summary>
        ''' Copies the mirror id, Suspend and the base's stored server key.
        ''' </summary>
        Protected Sub New(ByVal aTransId As CProcessTransId)
            m_nMirrorId = aTransId.m_nMirrorId
            m_bSuspend = aTransId.m_bSuspend
            m_strServerKey = aTransId.m_strServerKey
        End Sub

        Public ReadOnly Property MirrorId() As Integer Implements IProcessTransId.MirrorId
            Get
                Return m_nMirrorId
            End Get
        End Property

        Public Property Suspend() As Boolean Implements IProcessTransId.Suspend
            Get
                Return m_bSuspend
            End Get
            Set(ByVal Value As Boolean)
                m_bSuspend = Value
            End Set
        End Property

        Public Overridable Property ServerKey() As String Implements IProcessTransId.ServerKey
            Get
                Return m_strServerKey
            End Get
            Set(ByVal Value As String)
                m_strServerKey = Value
            End Set
        End Property

        Public Overridable ReadOnly Property IsValid() As Boolean Implements IProcessTransId.IsValid
            Get
                Return m_nMirrorId <> cInvalid.MirrorId
            End Get
        End Property

        ''' <summary>
        ''' Equal mirror ids; False for Nothing.
        ''' </summary>
        Public Function IsEqual(ByVal aTransId As IProcessTransId) As Boolean Implements IProcessTransId.IsEqual
            If aTransId Is Nothing Then Return False
            Return aTransId.MirrorId = m_nMirrorId
        End Function

        Public Overridable Function Clone() As IProcessTransId Implements IProcessTransId.Clone
            Return New CProcessTransId(Me)
        End Function

        Public Overrides Function ToString() As String
            Return m_nMirrorId.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' The first anCount transaction ids of an array.
    ''' </summary>
    Public Class CProcessTransIdList
        Private m_TransIds() As IProcessTransId

        Public Sub New(ByVal aTransIds() As IProcessTransId, ByVal anCount As Integer)
            ReDim m_TransIds(anCount - 1)
            Array.Copy(aTransIds, m_TransIds, anCount)
        End Sub
    End Class

    ''' <summary>
    ''' A named trigger of controlling parameters.
    ''' </summary>
    Public Class CProcessTrigger
        Private m_strName As String

        Public Sub New(ByVal astrName As String)
            m_strName = astrName
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_strName
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The history of parameter values, by client.
    ''' </summary>
    Public Interface IProcessHistory
        Sub Register(ByVal astrClient As String)
    End Interface

    ''' <summary>
    ''' The data the process component shares with its model.
    ''' </summary>
    Public Interface IProcessMirrorGlobalData
        ReadOnly Property ParamHistory() As IProcessHistory
    End Interface

#End Region

#Region "descriptor bases"

    ''' <summary>
    ''' The table of the blocks of a model: key and type of each block.
    ''' </summary>
    Public MustInherit Class CProcessBlockTable
        Protected Sub New()
        End Sub

        Public MustOverride Sub Close()
        Public MustOverride Function [New]() As Boolean
        Public MustOverride Function Open() As Boolean
        Public MustOverride Function Save() As Boolean
        Public MustOverride Function AddBlockInfo(ByVal aBlockKey As CProcessKey, ByVal astrType As String) As Boolean
        Public MustOverride ReadOnly Property BlockCount() As Integer
        Public MustOverride Sub GetBlockInfo(ByVal anIndex As Integer, ByRef aBlockKey As CProcessKey, ByRef astrType As String)
    End Class

    ''' <summary>
    ''' The description of one block type: its tags, aspects and events.
    ''' </summary>
    Public MustInherit Class CProcessBlockDesc
        Protected Sub New()
        End Sub

        Public MustOverride Sub Close()
        Public MustOverride Function Open(ByVal astrBlockType As String) As Boolean
        Public MustOverride ReadOnly Property TagCount() As Integer
        Public MustOverride Function GetTagName(ByVal anIndex As Integer) As String
        Public MustOverride Function GetTagDesc(ByVal anIndex As Integer) As CProcessTagDesc
        Public MustOverride Function GetTagDesc(ByVal astrName As String) As CProcessTagDesc
        Public MustOverride ReadOnly Property AspectCount() As Integer
        Public MustOverride Function GetAspectName(ByVal anIndex As Integer) As String
        Public MustOverride Function GetAspectDesc(ByVal anIndex As Integer) As CProcessAspectDesc
        Public MustOverride ReadOnly Property EventCount() As Integer
        Public MustOverride Function GetEventName(ByVal anIndex As Integer) As String
        Public MustOverride Function GetEventDesc(ByVal anIndex As Integer) As CProcessAspectDesc
    End Class

    ''' <summary>
    ''' The data of one block: its text and the data of its tags.
    ''' </summary>
    Public MustInherit Class CProcessBlockData
        Protected Sub New()
        End Sub

        Public MustOverride Function [Select](ByVal aBlockKey As CProcessKey) As Boolean
        Public MustOverride ReadOnly Property Text() As String
        Public MustOverride Function GetTagData(ByVal astrTagName As String, ByVal astrBlockRef As String) As CProcessTagData
    End Class

    ''' <summary>
    ''' The description of one aspect: its name and the names of its tags.
    ''' </summary>
    Public MustInherit Class CProcessAspectDesc
        Protected Sub New()
        End Sub

        Public MustOverride ReadOnly Property AspectName() As String
        Public MustOverride ReadOnly Property TagCount() As Integer
        Public MustOverride Function GetTagName(ByVal anIndex As Integer) As String
    End Class

    ''' <summary>
    ''' The description of one tag.
    ''' </summary>
    Public MustInherit Class CProcessTagDesc
        Protected Sub New()
        End Sub

        Public MustOverride ReadOnly Property TagName() As String
        Public MustOverride ReadOnly Property TagModeStr() As String
        Public MustOverride ReadOnly Property TagDataTypeStr() As String
        Public MustOverride ReadOnly Property Precision() As Integer
        Public MustOverride ReadOnly Property TagAddress() As String
        Public MustOverride ReadOnly Property StartValue() As String
    End Class

    ''' <summary>
    ''' The data of one tag: text, unit, start value and range text.
    ''' </summary>
    Public MustInherit Class CProcessTagData
        Protected Sub New()
        End Sub

        Public MustOverride Function [Select](ByVal astrTagName As String) As Boolean
        Public MustOverride ReadOnly Property Text() As String
        Public MustOverride ReadOnly Property Unit() As String
        Public MustOverride ReadOnly Property StartValue() As String
        Public MustOverride ReadOnly Property Range() As String
    End Class

    ''' <summary>
    ''' The table of the groups of a model.
    ''' </summary>
    Public MustInherit Class CProcessGroupTable
        Private m_strName As String

        Protected Sub New(ByVal astrName As String)
            m_strName = astrName
        End Sub

        Public MustOverride Sub Close()
        Public MustOverride Function Open() As Boolean
        Public MustOverride ReadOnly Property GroupCount() As Integer
        Public MustOverride Function GetGroupId(ByVal anIndex As Integer) As String
        Public MustOverride Function GetGroupName(ByVal anIndex As Integer) As String
        Public MustOverride Function GetGroupType(ByVal anIndex As Integer) As String
    End Class

    ''' <summary>
    ''' The description of the group opened last: its id, name, type, children and blocks.
    ''' </summary>
    Public MustInherit Class CProcessGroupDesc
        Protected Sub New()
        End Sub

        Public MustOverride Sub Close()
        Public MustOverride Function Open(ByVal astrGroupId As String) As Boolean
        Public MustOverride ReadOnly Property GroupID() As String
        Public MustOverride ReadOnly Property GroupName() As String
        Public MustOverride ReadOnly Property GroupType() As String
        Public MustOverride ReadOnly Property IsRoot() As Boolean
        Public MustOverride ReadOnly Property GroupCount() As Integer
        Public MustOverride Function GetGroupID(ByVal anIndex As Integer) As String
        Public MustOverride Function GetGroupName(ByVal anIndex As Integer) As String
        Public MustOverride ReadOnly Property BlockCount() As Integer
        Public MustOverride Function GetBlockName(ByVal anIndex As Integer) As String
        Public MustOverride Function GetBlockId(ByVal anIndex As Integer) As String
        Public MustOverride Function GetBlockType(ByVal anIndex As Integer) As String
    End Class

#End Region

End Namespace
