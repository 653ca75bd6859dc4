Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' The host's part: the process component that owns the model. It opens the model database,
''' builds the blocks and the group tree from the library's descriptors, parses the
''' dependencies, applies the data, and serves the library as its global data, parameter and
''' function notify, parameter history and just-in-time parse provider.
''' </summary>
Public Class CHostModel
    Implements IMirrorGlobalData, IParameterNotify, IFunctionNotify, IProcessHistory, IDependParseProvider

    ''' <summary>
    ''' Set by Open; Build and every member that reads descriptors or language text go through it,
    ''' so Open must have succeeded before any of them runs.
    ''' </summary>
    Private m_ModelDatabase As CTrovisModelDatabase = Nothing
    ''' <summary>
    ''' Created in Open before the database is opened, so it exists even when Open returns False;
    ''' IMirrorGlobalData.Environment hands out this one instance.
    ''' </summary>
    Private m_Environment As CHostEnvironment = Nothing
    ''' <summary>
    ''' One call context, shared through IMirrorGlobalData.CallContext with every block, parameter
    ''' and group built with Me as global data.
    ''' </summary>
    Private m_CallContext As New CCallContext
    ''' <summary>
    ''' Filled by BuildBlocks and complete before BuildGroups runs, because each group is created
    ''' against this list.
    ''' </summary>
    Private m_Blocks As New CProcessBlockList
    ''' <summary>
    ''' Holds every built group, roots and children alike. BuildGroup adds a group only after its
    ''' children, so children come before their parents here.
    ''' </summary>
    Private m_Groups As New CProcessGroupList
    Private m_Roots As New ArrayList
    ''' <summary>
    ''' Filled by Parse and keyed by aBlock.Key.Key; ApplyData reads it, so Parse must run first.
    ''' </summary>
    Private m_DependTables As New Hashtable
    ''' <summary>
    ''' Created in Parse. CreateParser copies its Dependences, so just-in-time parsers can only be
    ''' made after Build.
    ''' </summary>
    Private m_Parser As CTrovisDependParser = Nothing
    ''' <summary>
    ''' The singleton block's key; the joined tree, the block table, the parser and GetParameter all
    ''' use it.
    ''' </summary>
    Private m_DevBlockKey As CProcessKey = Nothing
    ''' <summary>
    ''' Notify appends to it and keeps duplicates, in arrival order.
    ''' </summary>
    Private m_Events As New ArrayList
    Private m_strClient As String = String.Empty

    ''' <summary>
    ''' Opens the model file of the folder (which must end with a path separator) for one
    ''' version, with the language files of the dictionary descriptor.
    ''' </summary>
    Public Function Open(ByVal astrFolder As String, ByVal astrFileName As String, ByVal aVersion As CVersionDesc, _
                         ByVal aDictDesc As CDictionaryDesc, ByVal astrLanguage As String, ByVal anUserLevel As Integer) As Boolean
        m_Environment = New CHostEnvironment(astrLanguage, anUserLevel)
        m_ModelDatabase = New CTrovisModelDatabase(astrFolder, astrFileName, aVersion, aDictDesc, Nothing)
        ' The language is opened only on an opened database; a failed open returns False without
        ' trying it.
        If Not m_ModelDatabase.Open() Then Return False
        Return m_ModelDatabase.OpenLanguage(astrLanguage)
    End Function

    ''' <summary>
    ''' Builds the blocks and the group tree, parses them, and applies the parsed data.
    ''' </summary>
    Public Function Build() As Boolean
        ' Every later step, including GetParameter, refers to the singleton block through this one
        ' key.
        m_DevBlockKey = New CProcessKey(m_ModelDatabase.SingletonBlockName)
        ' The block descriptors find their aspects in the joined tree, so it is built first.
        If CTrovisJoinedTreeTable.Create(m_ModelDatabase, New String() {m_DevBlockKey.Name}) Is Nothing Then Return False
        ' Blocks come before groups, since CHostGroup.Create takes m_Blocks. A failure here
        ' returns False and leaves the blocks built so far in m_Blocks.
        If Not BuildBlocks() Then Return False
        If Not BuildGroups() Then Return False
        ' Parse fills m_DependTables and prepares blocks and groups; ApplyData reads those tables,
        ' so the order is fixed.
        Parse()
        ApplyData()
        Return True
    End Function

    ''' <summary>
    ''' Builds one CHostBlock per block table entry and stops with False at the first block
    ''' descriptor that fails to open.
    ''' </summary>
    Private Function BuildBlocks() As Boolean
        ' The main block's parameter table is built from the main table before it is described.
        m_ModelDatabase.Database.CreateMainBlock(New CMainBlockDesc)
        Dim aBlockTable As New CTrovisBlockTable(m_ModelDatabase)
        aBlockTable.[New]()
        ' The singleton block is registered under the PARAMETER type; GetBlockInfo below returns
        ' that type, and the block descriptor is then opened with it.
        aBlockTable.AddBlockInfo(m_DevBlockKey, CTrovisTable.PARAMETER)
        For nBlock As Integer = 0 To aBlockTable.BlockCount - 1
            Dim aKey As CProcessKey = Nothing
            Dim strType As String = String.Empty
            ' Fills aKey and strType through its ByRef arguments.
            aBlockTable.GetBlockInfo(nBlock, aKey, strType)
            Dim aBlockDesc As New CTrovisBlockDesc(m_ModelDatabase)
            If Not aBlockDesc.Open(strType) Then Return False
            Dim aBlock As New CHostBlock(Me, aKey)
            For nTag As Integer = 0 To aBlockDesc.TagCount - 1
                ' The descriptor is shared and repointed on every call, so it is read at once.
                Dim aTagDesc As CProcessTagDesc = aBlockDesc.GetTagDesc(nTag)
                ' Enum.Parse maps a TypeCode name, e.g. "Double" to TypeCode.Double, and throws
                ' for a name that is not a TypeCode member.
                Dim aDataType As TypeCode = CType([Enum].Parse(GetType(TypeCode), aTagDesc.TagDataTypeStr), TypeCode)
                Dim aParameter As New CHostParameter(aTagDesc.TagName, aDataType, Me)
                Dim aTransId As CSDCTransId = CSDCTransId.Create()
                ' The transfer id carries the tag's address as its server key.
                aTransId.ServerKey = aTagDesc.TagAddress
                aParameter.TransId = aTransId
                ' With an empty start value the parameter keeps the value its constructor gave it.
                If aTagDesc.StartValue <> String.Empty Then
                    ' Passes False, while IParameterNotify.SetValue passes True for values set
                    ' later.
                    aParameter.SetValue(New CProcessValue(aTagDesc.StartValue, aDataType), False)
                End If
                aBlock.AddTag(aParameter)
            Next
            ' Each aspect is resolved against the tags just added to this block.
            For nAspect As Integer = 0 To aBlockDesc.AspectCount - 1
                Dim aAspectDesc As CProcessAspectDesc = aBlockDesc.GetAspectDesc(nAspect)
                Dim aTags As New CProcessTagList
                For nTag As Integer = 0 To aAspectDesc.TagCount - 1
                    Dim aTag As CProcessTag = aBlock.GetTag(aAspectDesc.GetTagName(nTag))
                    ' Names the block does not know are dropped, so an aspect can end up with
                    ' fewer tags or none.
                    If aTag IsNot Nothing Then aTags.Add(aTag)
                Next
                aBlock.SetAspect(aAspectDesc.AspectName, aTags)
            Next
            ' A new descriptor is made per block and closed before the block is stored.
            aBlockDesc.Close()
            m_Blocks.Add(aBlock)
        Next
        Return True
    End Function

    ''' <summary>
    ''' One descriptor is reused for all groups. Only root groups start a build, so a group reached
    ''' from no root is never built. Returns False when no root exists.
    ''' </summary>
    Private Function BuildGroups() As Boolean
        Dim aGroupTable As New CTrovisGroupTable(m_ModelDatabase)
        If Not aGroupTable.Open() Then Return False
        Dim aGroupDesc As New CTrovisGroupDesc(m_ModelDatabase)
        For nGroup As Integer = 0 To aGroupTable.GroupCount - 1
            Dim strId As String = aGroupTable.GetGroupId(nGroup)
            ' An id whose descriptor fails to open is skipped.
            If aGroupDesc.Open(strId) AndAlso aGroupDesc.IsRoot Then m_Roots.Add(BuildGroup(aGroupDesc, strId))
        Next
        Return m_Roots.Count > 0
    End Function

    ''' <summary>
    ''' Builds depth-first and reopens the descriptor itself, since the caller's loop or a sibling's
    ''' recursion may have repointed it.
    ''' </summary>
    Private Function BuildGroup(ByVal aGroupDesc As CTrovisGroupDesc, ByVal astrId As String) As CHostGroup
        aGroupDesc.Open(astrId)
        Dim aGroup As New CHostGroup(Me)
        ' Create runs while the descriptor still points at this group, before any child is opened.
        aGroup.Create(aGroupDesc, m_Blocks)
        ' Opening a child repoints the descriptor, so the child ids are read first.
        Dim astrChildIds As New ArrayList
        For nChild As Integer = 0 To aGroupDesc.GroupCount - 1
            astrChildIds.Add(aGroupDesc.GetGroupID(nChild))
        Next
        For Each strChildId As String In astrChildIds
            aGroup.AddChild(BuildGroup(aGroupDesc, strChildId))
        Next
        ' Added after all children, so m_Groups is in post-order.
        m_Groups.Add(aGroup)
        Return aGroup
    End Function

    Private Sub Parse()
        m_Parser = New CTrovisDependParser(m_ModelDatabase, Me, Nothing)
        ' The parser sees the complete block and group lists, so Parse must follow BuildBlocks and
        ' BuildGroups.
        m_Parser.Create(m_Groups, m_Blocks, m_DevBlockKey, Me, Me)
        For nBlock As Integer = 0 To m_Blocks.Count - 1
            Dim aBlock As CHostBlock = DirectCast(m_Blocks(nBlock), CHostBlock)
            Dim aDependTable As CTrovisDependTable = m_Parser.ParseBlock(aBlock)
            aBlock.PrepareInit(aDependTable)
            ' A later block with the same key overwrites the earlier table.
            m_DependTables(aBlock.Key.Key) = aDependTable
        Next
        ' One table parsed for all groups is passed three times to each group. A single view
        ' property table is shared by every group.
        Dim aGroupTable As CTrovisDependTable = m_Parser.ParseGroups()
        Dim aSeparatorTable As CTrovisDependTable = m_Parser.ParseSeparators()
        Dim aViewProperties As New Hashtable
        For nGroup As Integer = 0 To m_Groups.Count - 1
            DirectCast(m_Groups(nGroup), CHostGroup).PrepareInit(aGroupTable, aGroupTable, aGroupTable, aSeparatorTable, aViewProperties)
        Next
    End Sub

    ''' <summary>
    ''' Copies text, unit and range from the parsed data onto every tag of each block that has data;
    ''' blocks that Select rejects are skipped.
    ''' </summary>
    Private Sub ApplyData()
        Dim aBlockData As New CTrovisBlockData(m_DependTables)
        For nBlock As Integer = 0 To m_Blocks.Count - 1
            Dim aBlock As CProcessBlock = m_Blocks(nBlock)
            If Not aBlockData.Select(aBlock.Key) Then Continue For
            For nTag As Integer = 0 To aBlock.Tags.Count - 1
                Dim aTag As CProcessTag = aBlock.Tags(nTag)
                Dim aTagData As CProcessTagData = aBlockData.GetTagData(aTag.Name, String.Empty)
                aTag.Text = aTagData.Text
                aTag.Unit = aTagData.Unit
                ' The range text is parsed with ".." as separator in the tag's own data type.
                aTag.Range = CProcessRange.Parse(aTagData.Range, "..", aTag.DataType)
                Dim aValue As CProcessValue = aTag.Value
                Dim aRange As CProcessRange = aTag.Range
                Dim strUnit As String = aTag.Unit
                ' Only range and unit are taken back, and only when ResolveDepend returns True;
                ' otherwise the parsed values stay.
                If aTag.ResolveDepend(aValue, aRange, strUnit) Then
                    aTag.Range = aRange
                    aTag.Unit = strUnit
                End If
            Next
        Next
    End Sub

    Public ReadOnly Property ModelDatabase() As CTrovisModelDatabase
        Get
            Return m_ModelDatabase
        End Get
    End Property

    Public ReadOnly Property Blocks() As CProcessBlockList
        Get
            Return m_Blocks
        End Get
    End Property

    Public ReadOnly Property Groups() As CProcessGroupList
        Get
            Return m_Groups
        End Get
    End Property

    ''' <summary>
    ''' The root groups of the tree, in group table order.
    ''' </summary>
    Public ReadOnly Property Roots() As ArrayList
        Get
            Return m_Roots
        End Get
    End Property

    Public ReadOnly Property Parser() As CTrovisDependParser
        Get
            Return m_Parser
        End Get
    End Property

    ''' <summary>
    ''' The parsed depend table of each block, by block key.
    ''' </summary>
    Public ReadOnly Property DependTables() As Hashtable
        Get
            Return m_DependTables
        End Get
    End Property

    ''' <summary>
    ''' The events that IFunctionNotify heard, oldest first.
    ''' </summary>
    Public ReadOnly Property Events() As ArrayList
        Get
            Return m_Events
        End Get
    End Property

    ''' <summary>
    ''' The client that the parameter history registered last.
    ''' </summary>
    Public ReadOnly Property LastClient() As String
        Get
            Return m_strClient
        End Get
    End Property

    ''' <summary>
    ''' Looks only in the singleton block, so Build must have run first.
    ''' </summary>
    Public Function GetParameter(ByVal astrName As String) As CParameter
        Return DirectCast(m_Blocks.GetBlock(m_DevBlockKey).GetTag(astrName), CParameter)
    End Function

    ''' <summary>
    ''' Wraps the id in a new CProcessKey for the lookup.
    ''' </summary>
    Public Function GetGroup(ByVal astrId As String) As CHostGroup
        Return DirectCast(m_Groups.GetGroup(New CProcessKey(astrId)), CHostGroup)
    End Function

#Region "IMirrorGlobalData"
    Public Function GetLanguageText(ByVal astrKey As String) As String Implements IMirrorGlobalData.GetLanguageText
        ' Reads the table the database currently holds, so texts follow every later OpenLanguage
        ' call.
        Return m_ModelDatabase.LanguageTable.GetText(astrKey)
    End Function

    Public ReadOnly Property Environment() As CAppEnvironment Implements IMirrorGlobalData.Environment
        Get
            Return m_Environment
        End Get
    End Property

    Public ReadOnly Property ParameterNotify() As IParameterNotify Implements IMirrorGlobalData.ParameterNotify
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property CallContext() As CCallContext Implements IMirrorGlobalData.CallContext
        Get
            Return m_CallContext
        End Get
    End Property

    Public ReadOnly Property ParamHistory() As IProcessHistory Implements IProcessMirrorGlobalData.ParamHistory
        Get
            Return Me
        End Get
    End Property
#End Region

    Public Function SetValue(ByVal aParameter As CParameter, ByVal aValue As CProcessValue) As Boolean Implements IParameterNotify.SetValue
        ' Passes True, unlike the False used for start values in BuildBlocks.
        Return aParameter.SetValue(aValue, True)
    End Function

    Public Sub Notify(ByVal anEventId As IFunctionNotify.ftEvent) Implements IFunctionNotify.Notify
        m_Events.Add(anEventId)
    End Sub

    Public Sub Register(ByVal astrClient As String) Implements IProcessHistory.Register
        ' Overwrites the previous client; only the last one is kept.
        m_strClient = astrClient
    End Sub

    ''' <summary>
    ''' A parser for just-in-time parsing shares the cache of the model's parser.
    ''' </summary>
    Public Function CreateParser() As CTrovisDependParser Implements IDependParseProvider.Create
        ' Built the same way as in Parse, then made to share m_Parser's dependences instead of
        ' parsing them again.
        Dim aParser As New CTrovisDependParser(m_ModelDatabase, Me, Nothing)
        aParser.Create(m_Groups, m_Blocks, m_DevBlockKey, Me, Me)
        aParser.Dependences = m_Parser.Dependences
        Return aParser
    End Function

    ''' <summary>
    ''' Nothing is kept or released here.
    ''' </summary>
    Public Sub Completed(ByVal aParser As CTrovisDependParser) Implements IDependParseProvider.Completed
    End Sub
End Class
