''' <summary>
''' Describes the fixed "_MAIN" block parameters and builds the "_MAINPARAMTABLE" parameter table
''' from them. CMainBlockDesc holds a shared array of TItem entries (full name, data type, referable
''' flag) and hands out a fresh CMainParameterDesc wrapper per index. CMainParameterTable.Create
''' opens the database's main table and creates an eight-column parameter table. It then adds one
''' row per parameter, taking each default from the main-table row whose Type equals the parameter's
''' short name. The new table is added to the database only after all rows are in, and Create
''' returns at once if the table already exists.
''' </summary>
Public Class CMainParameterDesc
    Private m_Item As TItem = New TItem
    Protected Sub New()
    End Sub
    Public Sub New(ByVal aItem As TItem)
        MyBase.New()
        m_Item = aItem
    End Sub

    Public ReadOnly Property IDName() As String
        Get
            Return m_Item.strName
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' A name such as "_MAIN.PRECISION" yields "PRECISION"; a name without a dot is
            ' returned whole, and one with several dots yields its first part.
            Dim astrName As String() = IDName.Split("."c)
            If astrName.Length = 2 Then
                Return astrName(1)
            Else
                Return astrName(0)
            End If
        End Get
    End Property
    Public ReadOnly Property DataTypeStr() As String
        Get
            Return m_Item.strType
        End Get
    End Property
    ''' <summary>
    ''' Always empty; real defaults are looked up in the main table by
    ''' CMainParameterTable.AddMainParameter.
    ''' </summary>
    Public ReadOnly Property DefaultValue() As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Structure TItem
        Public strName As String
        Public strType As String
        Public bIsReferable As Boolean

        Public Sub New(ByVal astrName As String, ByVal astrType As String, ByVal abIsReferable As Boolean)
            Me.strName = astrName
            Me.strType = astrType
            Me.bIsReferable = abIsReferable
        End Sub
    End Structure
End Class

Public Class CMainBlockDesc
    Public Const CSTATETRIGGER As String = "_MAIN.STATE_TRIGGER"
    Public Const CSUPRESSFRAMEMESSAGES As String = "_MAIN.SUPRESS_FRAME_MESSAGES"
    Public Const CPRECISION As String = "_MAIN.PRECISION"
    Public Const CDEVICE_TAG As String = "_MAIN.DEVICE_TAG"
    Public Const CDEVICE_ADDRESS As String = "_MAIN.DEVICE_ADDRESS"
    Public Const CBMCP As String = "_MAIN.BMCP"
    Public Const CAPI As String = "_MAIN.API"
    Public Const CUDB_INFO As String = "_MAIN.UDB_INFO"
    Public Const CADDITIONAL_INFO_LINE As String = "_MAIN.ADDITIONAL_INFO_LINE"

    ''' <summary>
    ''' The array order fixes the indices ParamDesc serves; all nine entries are "VALUE" or
    ''' "STRING", and only the state trigger is marked not referable.
    ''' </summary>
    Private Shared m_gParamTable As CMainParameterDesc.TItem() = { _
    New CMainParameterDesc.TItem(CSTATETRIGGER, "VALUE", False), _
    New CMainParameterDesc.TItem(CSUPRESSFRAMEMESSAGES, "VALUE", True), _
    New CMainParameterDesc.TItem(CPRECISION, "VALUE", True), _
    New CMainParameterDesc.TItem(CDEVICE_ADDRESS, "VALUE", True), _
    New CMainParameterDesc.TItem(CAPI, "VALUE", True), _
    New CMainParameterDesc.TItem(CDEVICE_TAG, "STRING", True), _
    New CMainParameterDesc.TItem(CBMCP, "STRING", True), _
    New CMainParameterDesc.TItem(CUDB_INFO, "STRING", True), _
    New CMainParameterDesc.TItem(CADDITIONAL_INFO_LINE, "STRING", True)}

    Public Overridable ReadOnly Property ParamCount() As Integer
        Get
            Return m_gParamTable.Length
        End Get
    End Property

    Default Public Overridable ReadOnly Property ParamDesc(ByVal anIndex As Integer) As CMainParameterDesc
        Get
            ' Out-of-range indices give Nothing, which AddMainParameter rejects without adding a
            ' row.
            If anIndex < 0 OrElse anIndex >= m_gParamTable.Length Then
                Return Nothing
            End If
            Return New CMainParameterDesc(m_gParamTable(anIndex))
        End Get
    End Property
End Class


Public Class CMainParameterTable
    Public Const MAINPARAMTABLE As String = "_MAINPARAMTABLE"

    ''' <summary>
    ''' Column order must match the eight-element row array built in AddMainParameter.
    ''' </summary>
    Private Shared m_gMainParamCols() As String = New String() {"ID", "Name", "Default", "Range", "Class", "Edit", "Conversion", "State"}

    Private Function CreateMainParameterTable() As CTrovisParameterTable
        Dim aTable As CTrovisParameterTable = New CTrovisParameterTable()

        ' A failed creation makes Create return False before any row is added.
        If Not aTable.[New](MAINPARAMTABLE, m_gMainParamCols) Then Return Nothing

        Return aTable
    End Function

    Private Function AddMainParameter(ByVal aMainParamDesc As CMainParameterDesc, ByVal aMainTable As CTrovisMainTable, ByVal aMainParameterTable As CTrovisParameterTable) As Boolean
        If aMainParamDesc Is Nothing Then
            Return False
        End If
        Dim strParamName As String = aMainParamDesc.IDName
        Dim strShortName As String = aMainParamDesc.Name
        ' Matches the short name against the main table's Type column; -1 leaves strName empty, so
        ' the row gets an empty default and the descriptor's type.
        Dim nRowIndex As Integer = aMainTable.Find("Type", strShortName, 0)
        Dim strName As String = String.Empty
        Dim strDefault As String = String.Empty
        Dim strDataType As String = aMainParamDesc.DataTypeStr
        If nRowIndex <> -1 Then strName = aMainTable.GetName(nRowIndex)
        If strName <> String.Empty Then
            ' A parameter reference becomes a constant-string default and forces the type to
            ' "STRING"; any other name is used as the default as is.
            If CTrovisDependParser.IsParamRef(strName) Then
                strDefault = CTrovisDependParser.MakeConstantString(strName)
                strDataType = "STRING"
                strName = String.Empty
            Else
                strDefault = strName
                strName = String.Empty
            End If
        End If
        ' Maps to ID, Name, Default, Range, Class, Edit, Conversion, State; the data type goes
        ' into Class, and Edit receives strName, which is empty in every branch above.
        Dim astrParamDesc() As String = New String() {strParamName, strShortName, strDefault, String.Empty, strDataType, strName, String.Empty, String.Empty}
        aMainParameterTable.AddRow(astrParamDesc)
        Return True
    End Function
    Public Shared ReadOnly Property BlockKey() As ICS.Libraries.ProcessModel.CProcessKey
        Get
            Return New ICS.Libraries.ProcessModel.CProcessKey(MAINPARAMTABLE)
        End Get
    End Property

    Public Shared Function IsDefined(ByVal astrName As String) As Boolean
        ' A plain prefix test, so "_MAINPARAMTABLE" itself also counts as defined.
        Return astrName.StartsWith("_MAIN")
    End Function

    Public Function Create(ByVal aDatabase As CTrovisDatabase, ByVal aMainBlockDesc As CMainBlockDesc) As Boolean
        ' Makes Create idempotent: an existing table is left as it is and reported as success.
        If aDatabase.ContainsTable(MAINPARAMTABLE) Then Return True

        Dim aMainTable As New CTrovisMainTable()
        If Not aMainTable.Open(aDatabase) Then Return False

        Dim aMainParameterTable As CTrovisParameterTable = CreateMainParameterTable()
        If aMainParameterTable Is Nothing Then Return False

        Dim nIndex As Integer
        ' The per-row result is ignored, so a Nothing descriptor just leaves that parameter out.
        For nIndex = 0 To aMainBlockDesc.ParamCount - 1
            AddMainParameter(aMainBlockDesc.ParamDesc(nIndex), aMainTable, aMainParameterTable)
        Next
        ' Added only after every row is filled in.
        aDatabase.AddTable(aMainParameterTable)
        Return True
    End Function
End Class
