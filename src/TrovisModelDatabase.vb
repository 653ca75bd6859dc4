Option Strict On
Option Explicit On 

Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

Imports MIDETRA.DTM.Model.PrivateFunctions
Imports ICS.Libraries.EventLog


#Region "blocks"
'*----------------------------------------------------------------------------------------------
'* scope: public abstract class CBlock
'* type:  concrete
'* task:  the base object for all blocks used in DTM, blocks are the objects to be found in 
'*        any levels of a standard presentation
'*  
'* date and reason of change
'* 17.04.03 creation
'* 
'*----------------------------------------------------------------------------------------------
Public MustInherit Class CBlock
    Inherits CProcessBlock

#Region "fields"

    ' the global data is to be shared, used nearly in all blocks
    Protected m_GlobalData As IMirrorGlobalData = Nothing
    ' the block information may be used to build blocks and manage the build process -
    ' transfer the builded block to a graphic or another structure
    Private m_Dependences As CTrovisDependTable = Nothing


#End Region '   fields

#Region "properties and functions"

    '*-------------------------------------
    '*   constructor
    '*-------------------------------------
    '-------------------------------------
    ' task:
    ' param:   aGlobalData  - the global data to use
    '-------------------------------------
    Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New()
        m_GlobalData = aGlobalData
    End Sub

    '-------------------------------------
    ' task:
    ' set key and global data
    ' param:   aGlobalData  - the global data to use
    ' param:   aKey         - the key of the block
    '-------------------------------------
    Public Sub New(ByVal aGlobalData As IMirrorGlobalData, _
                   ByVal aKey As CProcessKey)
        MyBase.New(aKey)
        m_GlobalData = aGlobalData
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Sub New(ByVal aBlock As CBlock)
        MyBase.New(aBlock)
        ' The copy shares the same global data as the source block.
        m_GlobalData = aBlock.m_GlobalData
    End Sub

    Protected Overrides ReadOnly Property EventLog() As ICS.Libraries.EventLog.IEventLog
        Get
            ' This is resolved through the global data on every access, so m_GlobalData must
            ' be set.
            Return m_GlobalData.Environment.EventLog
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Function PrepareInit(ByVal blockDependTable As CTrovisDependTable) As Boolean
        ' A missing table leaves the block and its parameters unchanged.
        If blockDependTable Is Nothing Then Return False

        PrepareInit = False
        Try
            ' The table is stored before the mapping runs, so it stays assigned even when the
            ' mapping throws.
            m_Dependences = blockDependTable

            ' now map the block dependences to the parameter dependences 
            Dim nFound As Integer = -1
            Dim nParam As Integer
            Dim aParameter As CParameter
            ' Dependences are matched by walking the depend table forward. Each search starts
            ' one row after the previous hit, so the table is expected to list parameter IDs
            ' in the same order as Tags. After a miss nFound is -1, so the next search starts
            ' again at row 0. For example, hits at rows 3 and 7 make the following searches
            ' start at rows 4 and 8.
            For nParam = 0 To Tags.Count - 1
                ' Every tag must be a CParameter. Any other type throws here, the catch below
                ' ends the loop, and the remaining tags get no dependence record.
                aParameter = DirectCast(Tags(nParam), CParameter)

                ' find the parameter name in the block depend table
                nFound = m_Dependences.FindValue("ID", aParameter.Name, nFound + 1)

                ' set the parameters dependence record
                If nFound <> -1 Then
                    ' set the reference to the dependences of the dbprogram
                    aParameter.Dependences = New CTrovisDependRecord(m_Dependences, nFound)
                End If
            Next nParam
            PrepareInit = True

        Catch exc As Exception
            PrepareInit = False
        End Try
    End Function

    '-------------------------------------
    ' task:
    ' map the parameter of the parameter list using the combrefparamid
    ' param:   aParameter  - the selected parameter
    ' param:   astr()      - the set of parametername
    ' ret:     long        - no of parameter set
    '-------------------------------------
    Public Function AddComRefParams(ByVal aParameter As CParameter, ByVal astrTagNames() As String) As Integer
        ' Names not found in this block are skipped. The result counts only the names that
        ' were found, once per occurrence in the array.
        Dim nCount As Integer = 0
        Dim tag As CProcessTag
        For nIndex As Integer = 0 To astrTagNames.Length - 1
            ' the parameter name 
            ' search the parameter in the block
            tag = Me.GetTag(astrTagNames(nIndex))
            If Not tag Is Nothing Then
                aParameter.AddComRefParam(tag)
                nCount += 1
            End If
        Next nIndex
        Return nCount
    End Function

    '-------------------------------------
    ' task:
    ' remove all comref params from all tags
    '-------------------------------------
    Public Sub ClearComRefParam()
        Dim nIndex As Integer
        Dim aParam As CParameter
        For nIndex = 0 To Tags.Count - 1
            aParam = DirectCast(Tags(nIndex), CParameter)
            ' The Nothing check only covers empty entries; a tag of another type throws in
            ' DirectCast.
            If Not aParam Is Nothing Then
                aParam.ClearComRefParam()
            End If
        Next nIndex
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Function BuildControlingParams(ByVal astrAspect As String, _
                                          ByVal aParamList As CControlingParamList, _
                                          ByVal anContext As CParameter.eControlingContext) As Integer
        Dim aTags As CProcessTagList = Nothing
        ' An empty aspect selects all tags of the block.
        If astrAspect = String.Empty Then
            aTags = Me.Tags
        Else
            aTags = GetAspectTags(astrAspect)
        End If

        ' build the list of the group parameters
        Dim nCount As Integer = 0
        For nIndex As Integer = 0 To aTags.Count - 1
            Dim aParam As CParameter = DirectCast(aTags(nIndex), CParameter)
            If Not aParam Is Nothing Then
                ' The result is the sum of the counts reported by each parameter.
                nCount += aParam.BuildControlingParams(aParamList, anContext)
            End If
        Next nIndex
        Return nCount

    End Function

#End Region

End Class ' CBlock

#End Region '   blocks

#Region "common types for model"

'*----------------------------------------------------------------------------------------------
'* scope: 
'* type:  
'* task:  
'*  
'* date and reason of change
'* 06.07.03 creation
'* 
'*----------------------------------------------------------------------------------------------

'   the class to manage the property to view or hide 

Public Class CViewProperty
    Inherits CAccessProperty


    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Sub New()
        ' The state starts as Null, so until Enabled or Xor is used it comes from the access
        ' class check.
        m_TriState = New CTriState()

    End Sub


    '-------------------------------------
    ' task:
    ' param:   astrAccessClass  - the access class of the property
    ' param:   abEmptyGranted   - is access granted for an empty access class
    '-------------------------------------
    Public Sub New(ByVal astrAccessClass As String, ByVal abEmptyGranted As Boolean)
        MyBase.New(astrAccessClass, abEmptyGranted)
        m_TriState = New CTriState()
    End Sub

#Region "properties and methods"

    '------------------------------------- 
    ' task: 
    ' -------------------------------------------------------- 
    Private m_TriState As CTriState = New CTriState()


    ''' <summary>
    ''' Setting this fixes an explicit state that overrides the user-level check in GetState.
    ''' </summary>
    Public WriteOnly Property Enabled() As Boolean
        Set(ByVal Value As Boolean)
            m_TriState = New CTriState(Value)
        End Set
    End Property

    ''' <summary>
    ''' Exactly one True input sets the state to the first value, so (True, False) gives True
    ''' and (False, True) gives False. Equal inputs, (True, True) or (False, False), reset the
    ''' state to Null so the access class decides in GetState.
    ''' </summary>
    Public Sub [Xor](ByVal abValue1 As Boolean, ByVal abValue2 As Boolean)
        If abValue1 Xor abValue2 Then
            m_TriState = New CTriState(abValue1)
        Else
            m_TriState = New CTriState()
        End If
    End Sub

    Public Overloads Function GetState(ByVal nUserLevel As Integer) As CTriState
        ' An explicit state set by Enabled or Xor always wins. Without access control a Null
        ' state is returned as it is. Only with access control and a Null state is the user
        ' level checked.
        If Not Me.IsAccessControled OrElse Not m_TriState.IsNull Then Return m_TriState
        Return New CTriState(Me.IsGranted(nUserLevel))
    End Function

    ''' <summary>
    ''' This returns the raw state without the user-level fallback, so it can be Null.
    ''' </summary>
    Public Overloads Function GetState() As CTriState
        Return m_TriState
    End Function

#End Region

End Class ' CViewProperty


Public Class CViewProperties

    '-------------------------------------
    ' task:
    '-------------------------------------


#Region "fields"

    '   to access the view properties
    Friend Enum eViewProperty
        ''' <summary>
        ''' These values are array indexes and must keep the order of PROPERTIES: 0 VISIBLE, 1
        ''' LOCKED, 2 WRITE, 3 READ.
        ''' </summary>
        vcpVisible = 0
        vcpLocked = 1
        vcpWriteable = 2
        vcpReadable = 3
    End Enum

    ''' <summary>
    ''' This stays Nothing until Create is called. Until then every state is Null, so IsVisible,
    ''' IsWriteable and IsReadable report True and IsLocked reports False.
    ''' </summary>
    Protected m_Properties() As CViewProperty = Nothing

#End Region

#Region "properties and methods"

    ' the names of the properties as strings, this names have to similar to the names used in the 
    ' prms tables
    Public Shared ReadOnly PROPERTIES() As String = {"VISIBLE", "LOCKED", "WRITE", "READ"}

    '   the default values to accessproperties
    Protected Shared ReadOnly VIEWDEFAULTS() As Boolean = {False, False, False, False}

    '-------------------------------------
    ' task:
    ' return the access property represented by the int
    ' param:   anProperty - enum or index of the property to return
    '-------------------------------------
    Protected Function GetViewProperty(ByVal anProperty As Integer) As CViewProperty
        If m_Properties Is Nothing Then Return Nothing
        ' An out-of-range index gives Nothing rather than an exception, so the setters then do
        ' nothing.
        If anProperty < 0 OrElse anProperty >= m_Properties.Length Then Return Nothing
        Return m_Properties(anProperty)
    End Function

    '-------------------------------------
    ' task:
    ' return the access property represented by the string
    ' param:   astrProperty - string name of the property to find
    '-------------------------------------
    Protected Function GetViewProperty(ByVal astrProperty As String) As CViewProperty
        If m_Properties Is Nothing Then Return Nothing

        ' The position in PropertyNames is used directly as the index into m_Properties, so
        ' both must come from the same PropertyNames, as Create ensures. The name comparison
        ' is case-sensitive.
        Dim astrProperties() As String = PropertyNames
        Dim i As Integer

        For i = 0 To astrProperties.Length - 1
            If astrProperties(i) = astrProperty Then Return m_Properties(i)
        Next i

        Return Nothing
    End Function

    '-------------------------------------
    ' task:
    ' return the default associated to the property
    ' param:   astrProperty - string name of the property to find
    '-------------------------------------
    Protected Function GetDefault(ByVal astrProperty As String) As Boolean
        Dim astrProperties() As String = PropertyNames
        Dim i As Integer

        For i = 0 To astrProperties.Length - 1
            ' PropertyDefaults needs at least as many entries as PropertyNames. An unknown
            ' name gives False.
            If astrProperties(i) = astrProperty Then Return PropertyDefaults(i)
        Next i

        Return False
    End Function

    '-------------------------------------
    ' task:
    ' returns if the objects is visible for the param with the given user level
    ' param:   anUserLevel - user level of the user
    '-------------------------------------
    Protected Function Visible(ByVal anUserLevel As Integer) As CTriState
        Dim viewProperty As CViewProperty = GetViewProperty(eViewProperty.vcpVisible)
        If viewProperty Is Nothing Then
            ' A missing property yields Null, which the Is functions below treat as visible,
            ' writeable, readable and unlocked.
            Return CTriState.NULL
        End If

        Return viewProperty.GetState(anUserLevel)
    End Function

    '-------------------------------------
    ' task:
    ' returns if the objects is locked for the param with the given user level
    ' param:   anUserLevel - user level of the user
    '-------------------------------------
    Protected Function Locked(ByVal anUserLevel As Integer) As CTriState
        Dim viewProperty As CViewProperty = GetViewProperty(eViewProperty.vcpLocked)
        If viewProperty Is Nothing Then
            Return CTriState.NULL
        End If

        Return viewProperty.GetState(anUserLevel)
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Protected Function Writeable(ByVal anUserLevel As Integer) As CTriState
        Dim viewProperty As CViewProperty = GetViewProperty(eViewProperty.vcpWriteable)
        If viewProperty Is Nothing Then
            Return CTriState.NULL
        End If

        Return viewProperty.GetState(anUserLevel)
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Protected Function Readable(ByVal anUserLevel As Integer) As CTriState
        Dim viewProperty As CViewProperty = GetViewProperty(eViewProperty.vcpReadable)
        If viewProperty Is Nothing Then
            Return CTriState.NULL
        End If

        Return viewProperty.GetState(anUserLevel)
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Sub SetEnabled(ByVal astrProperty As String, _
                          ByVal abValue As Boolean)

        Dim viewProperty As CViewProperty = GetViewProperty(astrProperty)
        ' A name that matches no property is ignored.
        If viewProperty Is Nothing Then
            Return
        End If

        viewProperty.Enabled = abValue
    End Sub

    Friend Sub SetEnabled(ByVal anProperty As Integer, _
                          ByVal abValue As Boolean)

        Dim viewProperty As CViewProperty = GetViewProperty(anProperty)
        If viewProperty Is Nothing Then
            Return
        End If

        viewProperty.Enabled = abValue
    End Sub

    Friend Sub SetXorEnabled(ByVal anProperty As Integer, _
                              ByVal abXorValue1 As Boolean, _
                              ByVal abXorValue2 As Boolean)

        Dim viewProperty As CViewProperty = GetViewProperty(anProperty)
        If viewProperty Is Nothing Then
            Return
        End If

        viewProperty.[Xor](abXorValue1, abXorValue2)
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Protected Overridable ReadOnly Property PropertyNames() As String()
        Get
            Return PROPERTIES
        End Get
    End Property


    '-------------------------------------
    ' task:
    '-------------------------------------
    Protected Overridable ReadOnly Property PropertyDefaults() As Boolean()
        Get
            Return VIEWDEFAULTS
        End Get
    End Property

    '-------------------------------------
    ' task:
    ' factory for CViewProperty
    '-------------------------------------
    Protected Overridable Function CreateViewProperty(ByVal astrAccessClass As String, _
                                                      ByVal astrProperty As String) As CViewProperty
        ' The default of the property becomes abEmptyGranted, the access decision for an empty
        ' access class.
        Return New CViewProperty(astrAccessClass, GetDefault(astrProperty))
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Shared Function Contains(ByVal astrProperty As String) As Boolean
        ' This checks only the shared base names, not an overridden PropertyNames, and matches
        ' case-sensitively.
        Return (Array.IndexOf(PROPERTIES, astrProperty) <> -1)
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Sub Create()
        Dim astrProperties() As String = PropertyNames
        ' There is one slot per property name. Calling Create again discards every state set
        ' so far.
        ReDim m_Properties(astrProperties.Length - 1)
        Dim nIndex As Integer
        For nIndex = 0 To astrProperties.Length - 1
            ' Each property is created without an access class and with a Null state.
            m_Properties(nIndex) = New CViewProperty()
        Next nIndex
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        Dim nState As CTriState = Visible(anUserLevel)
        ' Only an explicit False hides the object; Null counts as visible.
        Return Not nState.IsFalse
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        Dim nState As CTriState = Locked(anUserLevel)
        ' Only an explicit True locks the object; Null counts as unlocked.
        Return nState.IsTrue
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Function IsWriteable(ByVal anUserLevel As Integer) As Boolean
        Dim nState As CTriState = Writeable(anUserLevel)
        ' Only an explicit False denies writing.
        Return Not nState.IsFalse
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean
        Dim nState As CTriState = Readable(anUserLevel)
        ' Only an explicit False denies reading.
        Return Not nState.IsFalse
    End Function

#End Region
End Class '  CViewProperties


#End Region ' common types for model


#Region "common types for parameter"

'*----------------------------------------------------------------------------------------------
'* scope: 
'* type:  
'* task:  
'*  
'* date and reason of change
'* 06.07.03 creation
'* 
'*----------------------------------------------------------------------------------------------

Public Class CTrovisParamDesc
    Inherits ICS.Libraries.ProcessModel.CProcessTagDesc

#Region "properties and methods"

    '---------------
    'КОНСТРУКТОР
    '---------------
    Public Sub New()
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Private m_ParamTable As CTrovisParameterTable = Nothing
    ''' <summary>
    ''' This must be set before any overridden property is read. They all read row 0, so the
    ''' table is expected to hold the described parameter as its first row.
    ''' </summary>
    Public Property ParamTable() As CTrovisParameterTable
        Get
            Return m_ParamTable
        End Get
        Set(ByVal Value As CTrovisParameterTable)
            m_ParamTable = Value
        End Set
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property TagName() As String
        Get
            ' The name and the address are both the ID of row 0.
            Return m_ParamTable.GetID(0)
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property TagModeStr() As String
        Get
            Return m_ParamTable.GetState(0)
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property TagDataTypeStr() As String
        Get
            ' der Parameterformattyp z.B. String 8
            Dim strClass As String = m_ParamTable.GetClass(0)
            ' Classes starting with "STRING", such as "STRING 8", and the class "ACTION" map
            ' to String. Classes starting with "BITLIST" map to Int64. Every other class,
            ' including an empty one, maps to Double. The comparisons are case-sensitive.
            If strClass.StartsWith("STRING") OrElse _
               strClass = "ACTION" Then
                Return TypeCode.String.ToString()
            End If

            If strClass.StartsWith("BITLIST") Then
                Return TypeCode.Int64.ToString()
            End If

            Return TypeCode.Double.ToString()
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property Precision() As Integer
        Get
            ' precision can't be below 0, cals no string precision, so -1, set to 0
            Dim nPrecision As Integer = CTrovisParameterTable.ParseStringPrecision(m_ParamTable.GetClass(0))
            ' -1 means the class carries no precision, so 0 is reported.
            If nPrecision = -1 Then
                Return 0
            End If

            Return nPrecision
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property TagAddress() As String
        Get
            Return m_ParamTable.GetID(0)
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property StartValue() As String
        Get
            ' may be empty in many cases
            Dim strStartValue As String = m_ParamTable.GetDefault(0)

            ' A default that refers to another parameter or to a function is not a literal
            ' value, so no start value is given.
            If CTrovisDependParser.IsParamRef(strStartValue) OrElse _
                CTrovisDependParser.IsFuncRef(strStartValue) Then
                Return String.Empty
            End If

            Return strStartValue
        End Get
    End Property

#End Region

End Class ' CTrovisParamDesc

'*----------------------------------------------------------------------------------------------

Public Class CTrovisParamData
    Inherits ICS.Libraries.ProcessModel.CProcessTagData

#Region "fields"

    Private m_DependTable As CTrovisDependTable = Nothing
    Private m_strTagName As String = String.Empty
    ''' <summary>
    ''' -1 means no row is selected, and the text properties then return placeholders.
    ''' </summary>
    Private m_nRow As Integer = -1

#End Region

#Region "properties and methods"

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Sub SetDependTable(ByVal aDependTable As CTrovisDependTable)
        m_DependTable = aDependTable
        m_nRow = -1
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function [Select](ByVal astrParamName As String) As Boolean
        ' find the parameter with the given name
        m_nRow = m_DependTable.FindValue("ID", _
                                         astrParamName, _
                                         m_nRow + 1)
        ' The search starts one row after the last selected row, so names are expected in
        ' table order. After a miss the row is -1 and the next search starts at row 0.
        ' SetDependTable must be called before the first Select.
        If m_nRow = -1 Then
            ' The name is kept even when no row matches.
            m_strTagName = astrParamName
            Return False
        Else
            m_strTagName = astrParamName
            Return True
        End If
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property Text() As String
        Get
            ' Text and Unit show a visible placeholder for an unknown parameter, while
            ' StartValue and Range give an empty string.
            If m_nRow = -1 Then Return "?Text?"

            Return m_DependTable.GetItem(m_nRow, "Comment")
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property Unit() As String
        Get
            If m_nRow = -1 Then Return "?Unit?"
            Return m_DependTable.GetItem(m_nRow, "Unit")
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property StartValue() As String
        Get
            If m_nRow = -1 Then Return String.Empty
            Return m_DependTable.GetItem(m_nRow, "Default")
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property Range() As String
        Get
            If m_nRow = -1 Then Return String.Empty

            Dim strRange As String = m_DependTable.GetItem(m_nRow, "Range")
            Dim strClass As String = m_DependTable.GetItem(m_nRow, "Class")

            ' An empty range and the "#NDEF#" marker are passed through unchanged. Any other
            ' range is prepared for parsing together with the parameter class.
            If Not strRange = String.Empty AndAlso _
               Not strRange = "#NDEF#" Then

                Range = CTrovisParameterTable.PrepareRangeToParse(strRange, strClass)
            Else
                Range = strRange
            End If
        End Get
    End Property

#End Region

End Class ' CTrovisParamData

#End Region ' common types for parameter


#Region "common types for group"

'*----------------------------------------------------------------------------------------------
'* scope: 
'* type:  
'* task:  
'*  
'* date and reason of change
'* 06.07.03 creation
'* 
'*----------------------------------------------------------------------------------------------

Public Class CTrovisGroupTable
    Inherits CProcessGroupTable


#Region "fields"

    Private m_Database As CTrovisDatabase = Nothing
    Private m_TreeTable As CTrovisTreeTable = Nothing
    Private m_DirectoryTable As CTrovisDirectoryTable = Nothing

#End Region '   fields

#Region "properties and methods"

    '-------------------------------------
    ' task:
    '-------------------------------------
    Protected Sub New()
        ' The protected constructors leave m_Database as Nothing, but Open needs it to be set.
        MyBase.New("grouptable")
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Protected Sub New(ByVal astrName As String)
        MyBase.New(astrName)
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Sub New(ByVal aModelDatabase As CTrovisModelDatabase)
        MyBase.New("grouptable")

        m_Database = aModelDatabase.Database
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Sub Close()
        ' currently nothing to do
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function Open() As Boolean
        Try
            ' select all groups and put in a new table
            ' first make a new tree table and open as treetable
            Dim treeTable As New CTrovisJoinedTreeTable()
            ' If the joined tree table can't be opened, Open returns False. Otherwise the
            ' groups are the rows whose "From Table" is "_DIRECTORY".
            If treeTable.Open(m_Database) = False Then
                Return False
            End If

            ' select all groups via the FROM column - and copy to a new treetable
            Dim condition As CSelectCondition = _
                New CSelectEqual("From Table", "_DIRECTORY")
            ' all groups
            m_TreeTable = treeTable.Select(condition, String.Empty)

            ' open the directory table
            m_DirectoryTable = New CTrovisDirectoryTable()
            m_DirectoryTable.Open(m_Database)

            Return True
        Catch exc As Exception
            ' Errors are logged and reported as False. Tables assigned before the failure stay
            ' set.
            CTraceLog.TraceErrorException(exc)
        End Try

        Return False
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property GroupCount() As Integer
        Get
            ' This is valid only after a successful Open.
            Return m_TreeTable.RowCount
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function GetGroupId(ByVal anIndex As Integer) As String
        Return m_TreeTable.GetID(anIndex)
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function GetGroupName(ByVal anIndex As Integer) As String
        ' The name is looked up in the directory table by the item ID of the group row.
        Return m_DirectoryTable.GetNameOfID( _
                                            m_TreeTable.GetItemID(anIndex))
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function GetGroupType(ByVal anIndex As Integer) As String
        ' Every index below GroupCount, including a negative one, gets the Trovis group type.
        If anIndex < GroupCount Then
            Return CTrovisGroupDesc.TROVISGROUP
        End If

        Return String.Empty
    End Function

#End Region '   properties and methods

End Class ' CTrovisGroupTable()

'*----------------------------------------------------------------------------------------------

Public Class CTrovisGroupDesc
    Inherits CProcessGroupDesc

#Region "constants"

    ''' <summary>
    ''' These are the optional per-parameter order columns of the database; IsUpDownloadDefined
    ''' decides whether they are used.
    ''' </summary>
    Public Const DTMUPLOADORDER As String = "DTM_UploadOrder"
    Public Const DTMDOWNLOADORDER As String = "DTM_DownloadOrder"
    Public Const TROVISGROUP As String = "DTMTrovisGroup"

#End Region

#Region "fields"

    Private m_ModelDatabase As CTrovisModelDatabase = Nothing
    ' save the tables for the read process of items and blocks
    Private m_GroupTable As CTrovisJoinedTreeTable = Nothing
    Private m_GroupDirTable As CTrovisTreeTable = Nothing
    Private m_GroupItemTable As CTrovisTreeTable = Nothing
    Private m_GroupParamTable As CTrovisTreeTable = Nothing

    ' for the selected group the group id
    Private m_strGroupId As String = String.Empty
    ' and the name
    Private m_strGroupName As String = String.Empty

    ' needed rows from tables
    Private m_Group As CTrovisTreeTable = Nothing
    Private m_strParentId As String = String.Empty
    Private m_Childs As CTrovisTreeTable = Nothing
    Private m_Separators As CTrovisTable = Nothing
    Private m_Items As CTrovisTreeTable = Nothing
    Private m_Blocks As CTrovisTreeTable = Nothing
    Private m_strBlockName As String = String.Empty

    ' avoid group dependly multiple calculation of the upload order and download order
    Private m_bUseIDColumn As Boolean = False

#End Region

#Region "properties and methods"

    '-------------------------------------
    ' task:
    ' used from trovisgrouptable
    '-------------------------------------
    Protected Sub New()
        MyBase.New()

    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Sub New(ByVal aModelDatabase As CTrovisModelDatabase)
        MyBase.New()

        m_ModelDatabase = aModelDatabase

        ' The joined table is filtered once here into groups, items (separators and
        ' parameters) and parameters. Open then only filters these views by group.
        m_GroupTable = New CTrovisJoinedTreeTable()
        m_GroupTable.Open(aModelDatabase.Database)

        ' find the directories - the groups
        Dim condition As CSelectCondition = _
          New CSelectEqual("From Table", "_DIRECTORY")
        m_GroupDirTable = m_GroupTable.Select(condition, String.Empty)
        ' find the items of application
        condition = New CSelectOr(New CSelectEqual("From Table", "_SEPARATOR"), _
                                  New CSelectEqual("From Table", "_PARAMETER"))
        m_GroupItemTable = m_GroupTable.Select(condition, String.Empty)
        ' find the pure parameters
        condition = New CSelectEqual("From Table", "_PARAMETER")
        m_GroupParamTable = m_GroupTable.Select(condition, String.Empty)

        ' This check runs once per model database. Null means it has not been decided yet. The
        ' computed result is written back, so later group descriptions reuse it instead of
        ' inspecting the columns again.
        Dim nState As CTriState = aModelDatabase.IsUpDownloadDefined
        If nState.IsNull Then
            nState = New CTriState(IsUpDownloadDefined(m_GroupTable))
            aModelDatabase.IsUpDownloadDefined = nState
        End If

        ' True when the order columns are missing or incomplete. LoadOrder then returns -1 as
        ' the order position for every parameter, so only the ID decides the order.
        m_bUseIDColumn = nState.IsFalse

    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Private Function IsUpDownloadDefined(ByVal aTable As CTrovisTreeTable) As Boolean
        ' check for the exsistence - is given optional in some revisions
        Dim bUpload As Boolean = aTable.ColExists(DTMUPLOADORDER)
        Dim bDownload As Boolean = aTable.ColExists(DTMDOWNLOADORDER)
        Dim strFormat As String
        ' if both not exists use id instead
        If Not bUpload And Not bDownload Then
            Return False
        End If

        ' When exactly one column exists, a warning is logged and ID is used for both
        ' directions, so an order column is never mixed with ID.
        If bUpload <> bDownload Then
            Dim strExisting As String = String.Empty
            Dim strMissing As String = String.Empty
            If bUpload Then
                strExisting = DTMUPLOADORDER
                strMissing = DTMDOWNLOADORDER
            Else
                strExisting = DTMDOWNLOADORDER
                strMissing = DTMUPLOADORDER
            End If
            strFormat = "Column {0} exists, however not column {1}, uses {2} instead of {1}"
            CTraceLog.TraceWarning(strFormat, strExisting, strMissing, "ID")

            Return False
        End If

        Dim bAllDefined As Boolean

        ' Both columns exist at this point.
        If bUpload Then
            ' check if one of this columns is empty
            ' if only one is empty, take ID
            bAllDefined = Not aTable.IsEmptyColumn(DTMUPLOADORDER) AndAlso _
                Not aTable.IsEmptyColumn(DTMDOWNLOADORDER)
            ' If either column is reported empty, ID is used for both directions.
            If Not bAllDefined Then
                ' if the first row for a table flag or parameter is empty - take all in ID
                strFormat = "One or both of the columns {0}, {1} are empty, {2} column used instead."
                CTraceLog.TraceWarning(strFormat, DTMUPLOADORDER, DTMDOWNLOADORDER, "ID")

                Return False
            End If
        End If
        Return True
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Private Function LoadOrder(ByVal astrParam As String, ByVal astrLoadOrder As String) As Integer()
        ' is the parameter available as parameter or flag ?
        ' find the parameter name in the blocks
        Dim nRow As Integer = m_Blocks.Find("Item ID", _
                                             astrParam, 0)
        ' Only the parameters of the group opened last are searched, starting at row 0, so the
        ' first row with that Item ID wins. An unknown name returns Nothing.
        If nRow = -1 Then
            Return Nothing
        End If

        Dim strResult As String
        Dim nIDPos As Integer
        Dim nOrderPos As Integer
        Try ' to convert the information for this row to hmi
            strResult = m_Blocks.GetItemString(nRow, "ID")
            ' A non-numeric ID or order cell throws. The empty catch swallows the exception
            ' and Nothing is returned, the same as for an unknown parameter.
            nIDPos = Integer.Parse(strResult)

            nOrderPos = -1
            If Not m_bUseIDColumn Then
                ' change order of nID and nIndex because text
                ' column is sorted alphabetically and nID is ongoing index
                strResult = m_Blocks.GetItemString(nRow, astrLoadOrder)
                If Not strResult = String.Empty Then
                    nOrderPos = Integer.Parse(strResult)
                Else
                    ' An empty order cell sorts after every defined position. For example,
                    ' order "" and ID "12" give {2147483647, 12}.
                    nOrderPos = Integer.MaxValue
                End If
            End If

            ' The order position comes first and the ID second, so the pairs can be compared
            ' element by element. For example, order "5" and ID "12" give {5, 12}.
            Return New Integer() {nOrderPos, nIDPos}
        Catch exc As Exception
        End Try

        Return Nothing
    End Function

    '-------------------------------------
    ' task:
    ' using given accesscontroltype
    '-------------------------------------
    Public Function GetAccessClass(ByVal astrProperty As String) As String
        ' This reads row 0 of the group opened last, using the property name as the column
        ' name.
        Return m_Group.GetItemString(0, astrProperty)
    End Function

    '-------------------------------------
    ' task:
    ' return the nuber of the item
    '-------------------------------------
    Public ReadOnly Property ItemCount() As Integer
        Get
            ' Items are the separators and parameters of the opened group, ordered by SortID.
            ' The index-based functions below use this order.
            Return m_Items.RowCount
        End Get
    End Property

    '-------------------------------------
    ' task:
    ' the name of the item with given index
    '-------------------------------------
    Public Function ItemName(ByVal anIndex As Integer) As String
        Return m_Items.GetItemID(anIndex)
    End Function

    '-------------------------------------
    ' task:
    ' the id of the item with given index
    '-------------------------------------
    Public Function ItemID(ByVal anIndex As Integer) As String
        Return m_Items.GetID(anIndex)
    End Function

    '-------------------------------------
    ' task:
    ' the type ot the item with given index
    '-------------------------------------
    Public Function ItemType(ByVal anIndex As Integer) As String
        ' This returns the "From Table" value, "_SEPARATOR" or "_PARAMETER".
        Return m_Items.GetFromTable(anIndex)
    End Function

    '-------------------------------------
    ' task:
    ' using given accesscontroltype
    '-------------------------------------
    Public Function GetItemAccessClass(ByVal anIndex As Integer, ByVal astrProperty As String) As String
        Return m_Items.GetItemString(anIndex, astrProperty)
    End Function

    '-------------------------------------
    ' task:
    ' the upload order of the given parameter
    '-------------------------------------
    Public Function UploadOrder(ByVal astrParam As String) As Integer()
        Return LoadOrder(astrParam, DTMUPLOADORDER)
    End Function

    '-------------------------------------
    ' task:
    ' the download order of the given parameter
    '-------------------------------------
    Public Function DownloadOrder(ByVal astrParam As String) As Integer()
        Return LoadOrder(astrParam, DTMDOWNLOADORDER)
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Sub Close()
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function Open(ByVal astrGroupId As String) As Boolean
        Try
            ' select the selected directory for data
            ' first select the group from using group_id
            m_Group = m_GroupDirTable.Select(New CSelectEqual("ID", astrGroupId), String.Empty)

            ' select the childs of the directory - is it always the parents parent
            Dim condition As CSelectCondition = New CSelectEqual("Parent ID", astrGroupId)
            ' Children are the directories whose Parent ID is this group, ordered by SortID.
            m_Childs = m_GroupDirTable.Select(condition, "SortID")

            m_strGroupId = astrGroupId
            ' select the parent of the group
            m_strParentId = m_Group.GetParentID(0)
            ' get the selected group name
            m_strGroupName = m_Group.GetName(0)

            ' select the separators for ruling the group build
            ' the Parent Table would be much better but some old versions consists partial the name
            condition = New CSelectEqual("Parent ID", astrGroupId)
            m_Items = m_GroupItemTable.Select(condition, "SortID")

            ' and for containig the parameters
            condition = New CSelectEqual("Parent ID", astrGroupId)
            m_Blocks = m_GroupParamTable.Select(condition, "SortID")

            ' The block name is resolved only when the group has parameters. With no rows
            ' BlockCount is 0 and GetBlockName returns an empty string, so a name left over
            ' from an earlier Open is never returned.
            If m_Blocks.RowCount > 0 Then
                ' get the version of the database to use the main parameter table
                Dim versionTable As CTrovisVersionTable = m_ModelDatabase.Database.GetThisVersionTable

                If Not versionTable Is Nothing Then
                    ' Without a version table the name keeps its previous value.
                    m_strBlockName = versionTable.GetTableNameOfMainType("_PARAMETER")
                End If
            End If

            Return True
        Catch exc As Exception
            ' Errors are logged and reported as False. Fields set before the failure keep
            ' their new values.
            CTraceLog.TraceErrorException(exc)
        End Try

        Return False
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property GroupID() As String
        Get
            Return m_strGroupId
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property GroupName() As String
        Get
            Return m_strGroupName
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property GroupType() As String
        Get
            Return TROVISGROUP
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property IsRoot() As Boolean
        Get
            ' The root group has an empty Parent ID.
            Return m_strParentId = String.Empty
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property GroupCount() As Integer
        Get
            Return m_Childs.RowCount
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function GetGroupID(ByVal anIndex As Integer) As String
        Return m_Childs.GetID(anIndex)
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function GetGroupName(ByVal anIndex As Integer) As String
        ' The child's name is looked up by its ID in the directory view.
        Return m_GroupDirTable.GetNameOfID(m_Childs.GetID(anIndex))
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property BlockCount() As Integer
        Get
            ' A group has at most one block, the main parameter table, and only when it has
            ' parameters.
            If m_Blocks.RowCount = 0 Then
                Return 0
            Else
                Return 1
            End If
        End Get
    End Property

    '-------------------------------------
    ' task:
    ' the main parameter table is sufficient
    '-------------------------------------
    Public Overrides Function GetBlockName(ByVal anIndex As Integer) As String
        If anIndex < BlockCount Then
            Return m_strBlockName
        End If

        Return String.Empty
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function GetBlockId(ByVal anIndex As Integer) As String
        ' The block is identified by its name alone, so the ID is always empty.
        If anIndex < BlockCount Then
            ' no block id necessary - only unique block name
            Return String.Empty
        End If

        Return String.Empty
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function GetBlockType(ByVal anIndex As Integer) As String
        If anIndex < BlockCount Then
            Return "_PARAMETER"
        End If

        Return String.Empty
    End Function

#End Region '   properties and methods

End Class ' CTrovisGroupDesc

#End Region ' common types for group

#Region "common types for block"
#End Region ' common types for block

#Region "common types for tag"
#End Region ' common types for tag
