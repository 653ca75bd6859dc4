Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports IXRIRIO.TurboDataSet

''' <summary>
''' Base of the project's tables: one table of a CTrovisDatabase, opened by name, whose cells all
''' read as strings. Open attaches the database's own table, so changes are shared with it.
''' </summary>
Public Class CTrovisTable
    Inherits CDatabaseTable

    ''' <summary>
    ''' The data type that a subclass reports for one of its columns.
    ''' </summary>
    Public Structure TItem
        Public strColumn As String
        Public dataType As TypeCode

        Public Sub New(ByVal astrColumn As String, ByVal aDataType As TypeCode)
            strColumn = astrColumn
            dataType = aDataType
        End Sub
    End Structure

    Public Const NAME As String = "Name"
    Public Const ID As String = "ID"
    Public Const COMMENT As String = "Comment"
    Public Const RANGE As String = "Range"
    Public Const TYPE As String = "Type"
    Public Const ITEMID As String = "Item ID"
    Public Const FROMTABLE As String = "From Table"
    Public Const PARAMETER As String = "_PARAMETER"
    Public Const DIRECTORY As String = "_DIRECTORY"
    Public Const SEPARATOR As String = "_SEPARATOR"
    Public Const LANGUAGE As String = "_LANGUAGE"
    Public Const MAIN As String = "_MAIN"
    Public Const LEVEL As String = "_LEVEL"
    Public Const [FUNCTION] As String = "_FUNCTION"

    Protected m_EventLog As IEventLog = Nothing
    Private m_DatabaseCache As CDatabase = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' An empty, open table in memory, without columns.
    ''' </summary>
    Public Sub New(ByVal astrTableName As String)
        MyBase.New()
        Attach(New CTurboDataTable(astrTableName))
    End Sub

    Protected Sub New(ByVal aTable As CTurboDataTable)
        MyBase.New()
        Attach(aTable)
    End Sub

    ''' <summary>
    ''' Attaches the database's table of that name itself, not a copy. A closed database or an
    ''' unknown name gives False and leaves the table closed.
    ''' </summary>
    Public Overridable Function Open(ByVal aDatabase As CTrovisDatabase, ByVal astrTableName As String) As Boolean
        Dim aTable As CTurboDataTable

        Attach(Nothing)
        If Not aDatabase.IsOpen Then Return False
        aTable = CType(aDatabase.GetTableDescriptor(astrTableName), CTurboDataTable)
        If aTable Is Nothing Then Return False
        Attach(aTable)
        m_EventLog = aDatabase.EventLog
        Return True
    End Function

    ''' <summary>
    ''' Attaches the table that the model database gives for the name (generic names come from
    ''' its common database) and takes over that table's event log.
    ''' </summary>
    Public Overridable Function Open(ByVal aModelDatabase As CModelDatabase, ByVal astrTableName As String) As Boolean
        Dim aTable As CDatabaseTable

        Attach(Nothing)
        aTable = aModelDatabase.GetTable(astrTableName)
        If aTable Is Nothing Then Return False
        Attach(CType(aTable.Descriptor, CTurboDataTable))
        If TypeOf aTable Is CTrovisTable Then m_EventLog = DirectCast(aTable, CTrovisTable).m_EventLog
        Return IsOpen
    End Function

    ''' <summary>
    ''' Opens the table if it exists; a missing table is no error.
    ''' </summary>
    Public Function TryOpen(ByVal aDatabase As CTrovisDatabase, ByVal astrTableName As String) As Boolean
        Return Open(aDatabase, astrTableName)
    End Function

    Public Function TryOpen(ByVal aModelDatabase As CModelDatabase, ByVal astrTableName As String) As Boolean
        Return Open(aModelDatabase, astrTableName)
    End Function

    ''' <summary>
    ''' Replaces the table by a new, empty one in memory with these columns.
    ''' </summary>
    Public Function [New](ByVal astrTableName As String, ByVal astrColumns() As String) As Boolean
        Attach(New CTurboDataTable(astrTableName))
        AddCols(astrColumns)
        Return True
    End Function

    ''' <summary>
    ''' Appends the rows of aTable, matching columns by name. Columns of aTable that this table
    ''' lacks are dropped; this table's other columns get an empty string.
    ''' </summary>
    Public Sub AddTable(ByVal aTable As CDatabaseTable)
        Dim astrColumns() As String = ColumnNames
        Dim astrValues() As String
        Dim nRow As Integer
        Dim nCol As Integer

        For nRow = 0 To aTable.RowCount - 1
            ReDim astrValues(astrColumns.Length - 1)
            For nCol = 0 To astrColumns.Length - 1
                astrValues(nCol) = aTable.GetItemString(nRow, astrColumns(nCol))
            Next
            AddRow(astrValues)
        Next
    End Sub

    ''' <summary>
    ''' A new table of the same name and columns with the rows for which the condition is true,
    ''' sorted by astrSortColumn unless it is empty. A row the condition cannot evaluate ends
    ''' the selection.
    ''' </summary>
    Public Overloads Function [Select](ByVal aCondition As CSelectCondition, ByVal astrSortColumn As String) As CTrovisTable
        Dim aResult As CTrovisTable = CreateEmptyCopy()
        Dim aState As CTriState
        Dim nRow As Integer

        For nRow = 0 To RowCount - 1
            aState = aCondition.Execute(Me, nRow)
            If aState.IsNull Then Exit For
            If aState.IsTrue Then aResult.AddRow(GetRowValues(nRow))
        Next
        If astrSortColumn <> String.Empty Then aResult.Sort(astrSortColumn)
        Return aResult
    End Function

    ''' <summary>
    ''' A new table of the same name and columns with the listed rows in list order. Indexes
    ''' outside the table are skipped.
    ''' </summary>
    Public Overloads Function [Select](ByVal anRowList() As Integer) As CTrovisTable
        Dim aResult As CTrovisTable = CreateEmptyCopy()
        Dim nRow As Integer

        For Each nRow In anRowList
            If nRow >= 0 AndAlso nRow < RowCount Then aResult.AddRow(GetRowValues(nRow))
        Next
        Return aResult
    End Function

    Public Function GetID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, ID)
    End Function

    Public Function GetName(ByVal anRow As Integer) As String
        Return GetItemString(anRow, NAME)
    End Function

    ''' <summary>
    ''' The name of the first row with that ID, or an empty string.
    ''' </summary>
    Public Function GetNameOfID(ByVal astrID As String) As String
        Dim nRow As Integer = Find(ID, astrID, 0)

        If nRow = -1 Then Return String.Empty
        Return GetName(nRow)
    End Function

    Public Function GetRange(ByVal anRow As Integer) As String
        Return GetItemString(anRow, RANGE)
    End Function

    ''' <summary>
    ''' True when the column is missing or every cell of it is empty.
    ''' </summary>
    Public Function IsEmptyColumn(ByVal astrColumn As String) As Boolean
        Dim nRow As Integer

        If Not ColExists(astrColumn) Then Return True
        For nRow = 0 To RowCount - 1
            If GetItemString(nRow, astrColumn) <> String.Empty Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' On the first row whose astrColumn cell equals astrValue, sets astrResult to the cell of
    ''' astrRefColumn and returns True. Without such a row astrResult stays as it is.
    ''' </summary>
    Protected Function GetRefString(ByVal astrColumn As String, ByVal astrRefColumn As String, _
      ByVal astrValue As String, ByRef astrResult As String) As Boolean
        Dim nRow As Integer = Find(astrColumn, astrValue, 0)

        If nRow = -1 Then Return False
        astrResult = GetItemString(nRow, astrRefColumn)
        Return True
    End Function

    ''' <summary>
    ''' True for ON, TRUE, YES or 1, trimmed and in any case.
    ''' </summary>
    Protected Shared Function IsOn(ByVal astrValue As String) As Boolean
        Select Case astrValue.Trim().ToUpperInvariant()
            Case "ON", "TRUE", "YES", "1"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The type that DataTypeTable gives for the column, else String. The cells themselves
    ''' always stay strings.
    ''' </summary>
    Public Overridable Function GetColType(ByVal astrColumn As String) As TypeCode
        Dim aItems() As TItem = DataTypeTable
        Dim aItem As TItem

        If aItems Is Nothing Then Return TypeCode.String
        For Each aItem In aItems
            If aItem.strColumn = astrColumn Then Return aItem.dataType
        Next
        Return TypeCode.String
    End Function

    Protected Overridable ReadOnly Property DataTypeTable() As TItem()
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Attaches the table of aTable; True when aTable is open.
    ''' </summary>
    Protected Overridable Function CreateFrom(ByVal aTable As CDatabaseTable) As Boolean
        If aTable Is Nothing Then
            Attach(Nothing)
            Return False
        End If
        Attach(CType(aTable.Descriptor, CTurboDataTable))
        Return aTable.IsOpen
    End Function

    ''' <summary>
    ''' The database that caches this table; only stored.
    ''' </summary>
    Public Property DatabaseCache() As CDatabase
        Get
            Return m_DatabaseCache
        End Get
        Set(ByVal Value As CDatabase)
            m_DatabaseCache = Value
        End Set
    End Property

    Public ReadOnly Property TurboDataTable() As CTurboDataTable
        Get
            Return CType(Descriptor, CTurboDataTable)
        End Get
    End Property

    ''' <summary>
    ''' A new in-memory table with this table's name, columns and event log, without rows.
    ''' </summary>
    Private Function CreateEmptyCopy() As CTrovisTable
        Dim aResult As New CTrovisTable(TableName)

        aResult.AddCols(ColumnNames)
        aResult.m_EventLog = m_EventLog
        Return aResult
    End Function

    Private Function GetRowValues(ByVal anRow As Integer) As String()
        Dim astrValues(ColCount - 1) As String
        Dim nCol As Integer

        For nCol = 0 To ColCount - 1
            astrValues(nCol) = GetItemString(anRow, nCol)
        Next
        Return astrValues
    End Function
End Class

''' <summary>
''' A table opened by its main type: the version table of the database names the real table.
''' </summary>
Public Class CTrovisVerDependTable
    Inherits CTrovisTable

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal aTable As CTurboDataTable)
        MyBase.New(aTable)
    End Sub

    ''' <summary>
    ''' Opens the table that the version table names for astrType, or the table astrType
    ''' itself when there is no version table or it names none. The base Open is called
    ''' directly, so a subclass's Open that calls this one does not run again.
    ''' </summary>
    Protected Function OpenTypeOf(ByVal aDatabase As CTrovisDatabase, ByVal astrType As String) As Boolean
        Return MyBase.Open(aDatabase, GetTableNameOfType(aDatabase, astrType))
    End Function

    Protected Function OpenTypeOf(ByVal aModelDatabase As CModelDatabase, ByVal astrType As String) As Boolean
        Dim aDatabase As CTrovisDatabase = DirectCast(aModelDatabase, CTrovisModelDatabase).Database

        Return MyBase.Open(aModelDatabase, GetTableNameOfType(aDatabase, astrType))
    End Function

    Private Shared Function GetTableNameOfType(ByVal aDatabase As CTrovisDatabase, ByVal astrType As String) As String
        Dim aVersionTable As CTrovisVersionTable = aDatabase.GetThisVersionTable
        Dim strName As String = String.Empty

        If aVersionTable IsNot Nothing Then strName = aVersionTable.GetTableNameOfMainType(astrType)
        If strName = String.Empty Then Return astrType
        Return strName
    End Function
End Class

''' <summary>
''' The tree of the model: one row per directory, separator or parameter, linked by Parent ID.
''' </summary>
Public Class CTrovisTreeTable
    Inherits CTrovisTable

    Private Const TREE As String = "_TREE"
    Private Const PARENTID As String = "Parent ID"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CTrovisDatabase) As Boolean
        Return MyBase.Open(aDatabase, TREE)
    End Function

    Public Function GetItemID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, ITEMID)
    End Function

    Public Function GetParentID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, PARENTID)
    End Function

    Public Function GetFromTable(ByVal anRow As Integer) As String
        Return GetItemString(anRow, FROMTABLE)
    End Function

    ''' <summary>
    ''' As the base Select, but the result is a tree table.
    ''' </summary>
    Public Overloads Function [Select](ByVal aCondition As CSelectCondition, ByVal astrSortColumn As String) As CTrovisTreeTable
        Dim aResult As New CTrovisTreeTable

        aResult.CreateFrom(MyBase.Select(aCondition, astrSortColumn))
        aResult.m_EventLog = m_EventLog
        Return aResult
    End Function

    ''' <summary>
    ''' The first row for which the condition is true; -1 when there is none or a row cannot be
    ''' evaluated first.
    ''' </summary>
    Public Overloads Function Find(ByVal aCondition As CSelectCondition) As Integer
        Dim aState As CTriState
        Dim nRow As Integer

        For nRow = 0 To RowCount - 1
            aState = aCondition.Execute(Me, nRow)
            If aState.IsNull Then Return -1
            If aState.IsTrue Then Return nRow
        Next
        Return -1
    End Function
End Class

''' <summary>
''' The version table: one row per version, keyed by Version, Manufacturer, DeviceType and
''' SubDeviceType. Its columns that begin with "_" name the table of that main type.
''' </summary>
Public Class CTrovisVersionTable
    Inherits CTrovisTable

    Private Const VERSIONTABLE As String = "_VERSION"
    Private Const VERSION As String = "Version"
    Private Const MANUFACTURER As String = "Manufacturer"
    Private Const DEVICETYPE As String = "DeviceType"
    Private Const SUBDEVICETYPE As String = "SubDeviceType"
    Private Const RANGEDELIMITER As String = ".."

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CTrovisDatabase) As Boolean
        Return MyBase.Open(aDatabase, VERSIONTABLE)
    End Function

    ''' <summary>
    ''' A new version table of the rows whose key columns equal the non-empty fields of
    ''' aVersionDesc; an empty field matches any row. Nothing when this table is closed.
    ''' </summary>
    Public Function SelectVersion(ByVal aVersionDesc As CVersionDesc) As CTrovisVersionTable
        Dim astrColumns() As String = {VERSION, MANUFACTURER, DEVICETYPE, SUBDEVICETYPE}
        Dim astrValues() As String = {aVersionDesc.Version, aVersionDesc.Manufacturer, _
            aVersionDesc.DeviceType, aVersionDesc.SubDeviceType}
        Dim aRows As New ArrayList
        Dim aResult As CTrovisVersionTable
        Dim bMatch As Boolean
        Dim nRow As Integer
        Dim nKey As Integer

        If Not IsOpen Then Return Nothing
        For nRow = 0 To RowCount - 1
            bMatch = True
            For nKey = 0 To astrColumns.Length - 1
                If astrValues(nKey) <> String.Empty AndAlso _
                  GetItemString(nRow, astrColumns(nKey)) <> astrValues(nKey) Then bMatch = False
            Next
            If bMatch Then aRows.Add(nRow)
        Next
        aResult = New CTrovisVersionTable
        aResult.CreateFrom(Me.Select(CType(aRows.ToArray(GetType(Integer)), Integer())))
        aResult.m_EventLog = m_EventLog
        Return aResult
    End Function

    ''' <summary>
    ''' The table name that row 0 gives for the main type (a column such as "_PARAMETER"), or
    ''' an empty string.
    ''' </summary>
    Public Function GetTableNameOfMainType(ByVal astrMainType As String) As String
        Return GetItemString(0, astrMainType)
    End Function

    ''' <summary>
    ''' The first column beginning with "_" whose row 0 cell equals astrTableName, or an empty
    ''' string.
    ''' </summary>
    Public Function GetMainTypeOfTableName(ByVal astrTableName As String) As String
        Dim strColumn As String

        For Each strColumn In ColumnNames
            If strColumn.StartsWith("_") AndAlso GetItemString(0, strColumn) = astrTableName Then Return strColumn
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' The range of row 0's optional Range column, such as "1.0..1.9", read as numbers; empty
    ''' when there is none or it is not numeric.
    ''' </summary>
    Public ReadOnly Property VersionRange() As CProcessRange
        Get
            Return CProcessRange.Parse(GetItemString(0, RANGE), RANGEDELIMITER, TypeCode.Double)
        End Get
    End Property

    ''' <summary>
    ''' Sets astrValue to row 0's cell of the column and returns True; False when the column is
    ''' missing.
    ''' </summary>
    Public Function GetVersionString(ByVal astrColumn As String, ByRef astrValue As String) As Boolean
        If Not ColExists(astrColumn) Then Return False
        astrValue = GetItemString(0, astrColumn)
        Return True
    End Function
End Class
