' A small stand-in for the outside library ICS.Libraries.VirtDatabase: only the members this project
' uses.

Imports ICS.Libraries.Core
Imports IXRIRIO.TurboDataSet

Namespace ICS.Libraries.VirtDatabase

    Public Enum ISortAndSearch_eSort
        None = 0
    End Enum

    ''' <summary>
    ''' A table that conditions can read and that combines with other tables.
    ''' </summary>
    Public Interface ITableQuery
        ReadOnly Property Name() As String
        ReadOnly Property PrimColumn() As String
        ReadOnly Property SortColumn() As String
        ReadOnly Property SortOrder() As ISortAndSearch_eSort
        ReadOnly Property RowCount() As Integer
        ''' <summary>
        ''' The index of the column, or -1.
        ''' </summary>
        Function GetColIndex(ByVal astrName As String) As Integer
        Function GetItemString(ByVal anRow As Integer, ByVal anCol As Integer) As String
        ''' <summary>
        ''' A new table of the rows whose astrColumn cell equals astrValue.
        ''' </summary>
        Function [Select](ByVal astrColumn As String, ByVal astrValue As String) As ITableQuery
        ''' <summary>
        ''' A new table of this table's rows and the rows of aTable it lacks.
        ''' </summary>
        Function Union(ByVal aTable As ITableQuery) As ITableQuery
        ''' <summary>
        ''' A new table of this table's rows that aTable also holds.
        ''' </summary>
        Function Intersect(ByVal aTable As ITableQuery) As ITableQuery
        ''' <summary>
        ''' A new table of this table's rows that aTable does not hold.
        ''' </summary>
        Function Complement(ByVal aTable As ITableQuery) As ITableQuery
    End Interface

    ''' <summary>
    ''' A condition on one row of a table: True, False, or Null when it cannot be evaluated.
    ''' </summary>
    Public MustInherit Class CSelectCondition
        Public MustOverride Function Execute(ByVal aTable As ITableQuery, ByVal anRow As Integer) As CTriState

        ''' <summary>
        ''' True for a condition that selects nothing by itself.
        ''' </summary>
        Public Overridable ReadOnly Property IsEmpty() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The cell equals the value (ordinal); Null for a missing column.
    ''' </summary>
    Public Class CSelectEqual
        Inherits CSelectCondition
        Protected m_strColumn As String
        Protected m_strValue As String

        Public Sub New(ByVal astrColumn As String, ByVal astrValue As String)
            m_strColumn = astrColumn
            m_strValue = astrValue
        End Sub

        Public Overrides Function Execute(ByVal aTable As ITableQuery, ByVal anRow As Integer) As CTriState
            Dim nCol As Integer = aTable.GetColIndex(m_strColumn)
            If nCol = -1 Then Return CTriState.NULL
            Return New CTriState(aTable.GetItemString(anRow, nCol) = m_strValue)
        End Function

        ''' <summary>
        ''' True for an empty column name.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return String.IsNullOrEmpty(m_strColumn)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The cell starts with the value (ordinal); Null for a missing column.
    ''' </summary>
    Public Class CSelectStartsWith
        Inherits CSelectEqual

        Public Sub New(ByVal astrColumn As String, ByVal astrValue As String)
            MyBase.New(astrColumn, astrValue)
        End Sub

        Public Overrides Function Execute(ByVal aTable As ITableQuery, ByVal anRow As Integer) As CTriState
            Dim nCol As Integer = aTable.GetColIndex(m_strColumn)
            If nCol = -1 Then Return CTriState.NULL
            Return New CTriState(aTable.GetItemString(anRow, nCol).StartsWith(m_strValue, StringComparison.Ordinal))
        End Function
    End Class

    ''' <summary>
    ''' Both conditions: False wins, then Null, else True.
    ''' </summary>
    Public Class CSelectAnd
        Inherits CSelectCondition
        Private m_Left As CSelectCondition
        Private m_Right As CSelectCondition

        Public Sub New(ByVal aLeft As CSelectCondition, ByVal aRight As CSelectCondition)
            m_Left = aLeft
            m_Right = aRight
        End Sub

        Public Overrides Function Execute(ByVal aTable As ITableQuery, ByVal anRow As Integer) As CTriState
            Dim aLeft As CTriState = m_Left.Execute(aTable, anRow)
            Dim aRight As CTriState = m_Right.Execute(aTable, anRow)
            If aLeft.IsFalse OrElse aRight.IsFalse Then Return CTriState.FALSE
            If aLeft.IsNull OrElse aRight.IsNull Then Return CTriState.NULL
            Return New CTriState(True)
        End Function

        ''' <summary>
        ''' True when both parts are empty.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return m_Left.IsEmpty AndAlso m_Right.IsEmpty
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Either condition: True wins, then Null, else False.
    ''' </summary>
    Public Class CSelectOr
        Inherits CSelectCondition
        Private m_Left As CSelectCondition
        Private m_Right As CSelectCondition

        Public Sub New(ByVal aLeft As CSelectCondition, ByVal aRight As CSelectCondition)
            m_Left = aLeft
            m_Right = aRight
        End Sub

        Public Overrides Function Execute(ByVal aTable As ITableQuery, ByVal anRow As Integer) As CTriState
            Dim aLeft As CTriState = m_Left.Execute(aTable, anRow)
            Dim aRight As CTriState = m_Right.Execute(aTable, anRow)
            If aLeft.IsTrue OrElse aRight.IsTrue Then Return New CTriState(True)
            If aLeft.IsNull OrElse aRight.IsNull Then Return CTriState.NULL
            Return CTriState.FALSE
        End Function

        ''' <summary>
        ''' True when both parts are empty.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                Return m_Left.IsEmpty AndAlso m_Right.IsEmpty
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A database of named tables.
    ''' </summary>
    Public MustInherit Class CDatabase
        Protected Sub New()
        End Sub

        Public MustOverride Function Open() As Boolean
        Public MustOverride Sub Close()
        Public MustOverride ReadOnly Property IsOpen() As Boolean
        Public MustOverride ReadOnly Property Name() As String
        Public MustOverride ReadOnly Property Version() As String
        Public MustOverride Function ContainsTable(ByVal astrTableName As String) As Boolean
        ''' <summary>
        ''' With abIsCached an existing name counts as success.
        ''' </summary>
        Public MustOverride Function AddTable(ByVal aTable As CDatabaseTable, ByVal abIsCached As Boolean) As Boolean
        ''' <summary>
        ''' The stored data of the table (a CTurboDataTable), or Nothing.
        ''' </summary>
        Public MustOverride Function GetTableDescriptor(ByVal astrTableName As String) As Object

        Public Function AddTable(ByVal aTable As CDatabaseTable) As Boolean
            Return AddTable(aTable, False)
        End Function

        Public Function AddTableToCache(ByVal aTable As CDatabaseTable) As Boolean
            Return AddTable(aTable, True)
        End Function
    End Class

    ''' <summary>
    ''' A table over one CTurboDataTable (its descriptor) of String cells. Without a descriptor
    ''' the table is closed and reads as empty. Columns are found by their exact name.
    ''' </summary>
    Public Class CDatabaseTable
        Implements ITableQuery

        Private m_Descriptor As CTurboDataTable = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal aDescriptor As CTurboDataTable)
            m_Descriptor = aDescriptor
        End Sub

        ''' <summary>
        ''' Works on aDescriptor itself (no copy); Nothing closes the table.
        ''' </summary>
        Protected Sub Attach(ByVal aDescriptor As CTurboDataTable)
            m_Descriptor = aDescriptor
        End Sub

        Public ReadOnly Property TableName() As String
            Get
                If m_Descriptor Is Nothing Then Return String.Empty
                Return m_Descriptor.TableName
            End Get
        End Property

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return m_Descriptor IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Descriptor() As Object
            Get
                Return m_Descriptor
            End Get
        End Property

        Public ReadOnly Property RowCount() As Integer Implements ITableQuery.RowCount
            Get
                If m_Descriptor Is Nothing Then Return 0
                Return m_Descriptor.Rows.Count
            End Get
        End Property

        Public ReadOnly Property ColCount() As Integer
            Get
                If m_Descriptor Is Nothing Then Return 0
                Return m_Descriptor.Columns.Count
            End Get
        End Property

        ''' <summary>
        ''' The column names in column order.
        ''' </summary>
        Public ReadOnly Property ColumnNames() As String()
            Get
                Dim strNames(ColCount - 1) As String
                Dim nCol As Integer
                For nCol = 0 To ColCount - 1
                    strNames(nCol) = m_Descriptor.Columns(nCol).ColumnName
                Next
                Return strNames
            End Get
        End Property

        ''' <summary>
        ''' "" for an index out of range.
        ''' </summary>
        Public Function GetColName(ByVal anCol As Integer) As String
            If anCol < 0 OrElse anCol >= ColCount Then Return String.Empty
            Return m_Descriptor.Columns(anCol).ColumnName
        End Function

        Public Function GetColIndex(ByVal astrName As String) As Integer Implements ITableQuery.GetColIndex
            Dim nCol As Integer
            For nCol = 0 To ColCount - 1
                If m_Descriptor.Columns(nCol).ColumnName = astrName Then Return nCol
            Next
            Return -1
        End Function

        Public Function ColExists(ByVal astrColumn As String) As Boolean
            Return GetColIndex(astrColumn) <> -1
        End Function

        ''' <summary>
        ''' "" for a bad row or column and for an empty (DBNull) cell; never throws.
        ''' </summary>
        Public Function GetItemString(ByVal anRow As Integer, ByVal anCol As Integer) As String Implements ITableQuery.GetItemString
            If anRow < 0 OrElse anRow >= RowCount OrElse anCol < 0 OrElse anCol >= ColCount Then Return String.Empty
            Return Convert.ToString(m_Descriptor.Rows(anRow)(anCol))
        End Function

        ''' <summary>
        ''' "" for a bad row, a missing column and an empty (DBNull) cell; never throws.
        ''' </summary>
        Public Function GetItemString(ByVal anRow As Integer, ByVal astrColumn As String) As String
            Return GetItemString(anRow, GetColIndex(astrColumn))
        End Function

        ''' <summary>
        ''' The first row at or after anStartRow whose cell equals astrValue (ordinal); -1 when
        ''' there is none or the column is missing.
        ''' </summary>
        Public Function Find(ByVal astrColumn As String, ByVal astrValue As String, ByVal anStartRow As Integer) As Integer
            Dim nCol As Integer = GetColIndex(astrColumn)
            If nCol = -1 Then Return -1
            Dim nRow As Integer
            For nRow = anStartRow To RowCount - 1
                If GetItemString(nRow, nCol) = astrValue Then Return nRow
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Does nothing for a bad row or a missing column.
        ''' </summary>
        Public Sub SetItemString(ByVal anRow As Integer, ByVal astrColumn As String, ByVal astrValue As String)
            Dim nCol As Integer = GetColIndex(astrColumn)
            If anRow < 0 OrElse anRow >= RowCount OrElse nCol = -1 Then Return
            m_Descriptor.Rows(anRow)(nCol) = astrValue
        End Sub

        ''' <summary>
        ''' Appends an empty String column; does nothing when the column exists.
        ''' </summary>
        Public Sub AddCol(ByVal astrColumn As String)
            If ColExists(astrColumn) Then Return
            m_Descriptor.Columns.Add(astrColumn, GetType(String))
        End Sub

        Public Sub AddCols(ByVal astrColumns() As String)
            For Each strColumn As String In astrColumns
                AddCol(strColumn)
            Next
        End Sub

        ''' <summary>
        ''' Value i goes into column i; missing values give "" and extra values are ignored.
        ''' </summary>
        Public Sub AddRow(ByVal astrValues() As String)
            Dim aRow As DataRow = m_Descriptor.NewRow()
            Dim nCol As Integer
            For nCol = 0 To ColCount - 1
                If nCol < astrValues.Length Then
                    aRow(nCol) = astrValues(nCol)
                Else
                    aRow(nCol) = String.Empty
                End If
            Next
            m_Descriptor.Rows.Add(aRow)
        End Sub

        ''' <summary>
        ''' Does nothing when astrOld is missing.
        ''' </summary>
        Public Sub RenameColName(ByVal astrOld As String, ByVal astrNew As String)
            Dim nCol As Integer = GetColIndex(astrOld)
            If nCol = -1 Then Return
            m_Descriptor.Columns(nCol).ColumnName = astrNew
        End Sub

        ''' <summary>
        ''' Sorts the rows in place by the column, stable. Two cells that are both integers
        ''' compare as numbers ("9" before "10"), others ordinal. A missing column does nothing.
        ''' </summary>
        Public Sub Sort(ByVal astrColumn As String)
            Dim nCol As Integer = GetColIndex(astrColumn)
            If nCol = -1 Then Return
            Dim nCount As Integer = RowCount
            Dim aItems(nCount - 1)() As Object
            Dim nOrder(nCount - 1) As Integer
            Dim nRow As Integer
            For nRow = 0 To nCount - 1
                aItems(nRow) = m_Descriptor.Rows(nRow).ItemArray
                nOrder(nRow) = nRow
            Next
            Array.Sort(nOrder, Function(anA As Integer, anB As Integer) As Integer
                                   Dim nResult As Integer = CompareCells(GetItemString(anA, nCol), GetItemString(anB, nCol))
                                   If nResult = 0 Then nResult = anA.CompareTo(anB)
                                   Return nResult
                               End Function)
            m_Descriptor.Rows.Clear()
            For nRow = 0 To nCount - 1
                m_Descriptor.Rows.Add(aItems(nOrder(nRow)))
            Next
        End Sub

        Private Shared Function CompareCells(ByVal astrA As String, ByVal astrB As String) As Integer
            Dim nA As Long
            Dim nB As Long
            If Long.TryParse(astrA, nA) AndAlso Long.TryParse(astrB, nB) Then Return nA.CompareTo(nB)
            Return String.CompareOrdinal(astrA, astrB)
        End Function

        ''' <summary>
        ''' A new table with the same name and those of the listed columns that exist, sorted by
        ''' astrSortColumn unless it is "". abDistinct keeps only the first of equal rows.
        ''' </summary>
        Public Function [Select](ByVal astrColumns() As String, ByVal astrSortColumn As String, ByVal abDistinct As Boolean) As CDatabaseTable
            Dim aResult As New CDatabaseTable(New CTurboDataTable(TableName))
            For Each strColumn As String In astrColumns
                If ColExists(strColumn) Then aResult.AddCol(strColumn)
            Next
            Dim aKeys As New Hashtable()
            Dim nRow As Integer
            For nRow = 0 To RowCount - 1
                Dim strValues() As String = aResult.ValuesOf(Me, nRow)
                Dim strKey As String = RowKey(strValues)
                If Not abDistinct OrElse Not aKeys.ContainsKey(strKey) Then
                    aResult.AddRow(strValues)
                    aKeys(strKey) = True
                End If
            Next
            If astrSortColumn <> String.Empty Then aResult.Sort(astrSortColumn)
            Return aResult
        End Function

        ''' <summary>
        ''' An inner join in Me's row order: each row of Me is matched with the first row of aTable
        ''' whose astrRefColumn equals Me's astrColumn; unmatched rows are dropped. The result has
        ''' Me's columns and then the listed columns Me lacks; each listed column takes the matched
        ''' row's value (also over a same-named column of Me), "" when aTable lacks it.
        ''' </summary>
        Public Function Join(ByVal aTable As CDatabaseTable, ByVal astrColumn As String, ByVal astrRefColumn As String, ByVal astrColumns() As String) As CDatabaseTable
            Dim aResult As New CDatabaseTable(New CTurboDataTable(TableName))
            aResult.AddCols(ColumnNames)
            aResult.AddCols(astrColumns)
            Dim nRow As Integer
            For nRow = 0 To RowCount - 1
                Dim nMatch As Integer = aTable.Find(astrRefColumn, GetItemString(nRow, astrColumn), 0)
                If nMatch <> -1 Then
                    Dim strValues() As String = aResult.ValuesOf(Me, nRow)
                    For Each strColumn As String In astrColumns
                        strValues(aResult.GetColIndex(strColumn)) = aTable.GetItemString(nMatch, strColumn)
                    Next
                    aResult.AddRow(strValues)
                End If
            Next
            Return aResult
        End Function

        ''' <summary>
        ''' The join above, listing every column of aTable except astrRefColumn.
        ''' </summary>
        Public Function Join(ByVal aTable As CDatabaseTable, ByVal astrColumn As String, ByVal astrRefColumn As String) As CDatabaseTable
            Dim aColumns As New ArrayList(aTable.ColumnNames)
            aColumns.Remove(astrRefColumn)
            Return Join(aTable, astrColumn, astrRefColumn, DirectCast(aColumns.ToArray(GetType(String)), String()))
        End Function

        ''' <summary>
        ''' The cells of row anRow of aTable in Me's columns, matched by name ("" for a column
        ''' that aTable lacks).
        ''' </summary>
        Private Function ValuesOf(ByVal aTable As ITableQuery, ByVal anRow As Integer) As String()
            Dim strValues(ColCount - 1) As String
            Dim nCol As Integer
            For nCol = 0 To ColCount - 1
                Dim nTableCol As Integer = aTable.GetColIndex(GetColName(nCol))
                If nTableCol = -1 Then
                    strValues(nCol) = String.Empty
                Else
                    strValues(nCol) = aTable.GetItemString(anRow, nTableCol)
                End If
            Next
            Return strValues
        End Function

        Private Shared Function RowKey(ByVal astrValues() As String) As String
            Return String.Join(vbNullChar, astrValues)
        End Function

        ''' <summary>
        ''' The row keys of aTable over Me's columns.
        ''' </summary>
        Private Function KeysOf(ByVal aTable As ITableQuery) As Hashtable
            Dim aKeys As New Hashtable()
            Dim nRow As Integer
            For nRow = 0 To aTable.RowCount - 1
                aKeys(RowKey(ValuesOf(aTable, nRow))) = True
            Next
            Return aKeys
        End Function

        ''' <summary>
        ''' A new table with Me's name and columns holding the rows of Me whose presence in
        ''' aKeys equals abInKeys.
        ''' </summary>
        Private Function CopyRows(ByVal aKeys As Hashtable, ByVal abInKeys As Boolean) As CDatabaseTable
            Dim aResult As New CDatabaseTable(New CTurboDataTable(TableName))
            aResult.AddCols(ColumnNames)
            Dim nRow As Integer
            For nRow = 0 To RowCount - 1
                Dim strValues() As String = ValuesOf(Me, nRow)
                If aKeys.ContainsKey(RowKey(strValues)) = abInKeys Then aResult.AddRow(strValues)
            Next
            Return aResult
        End Function

#Region "ITableQuery members that this project does not call"
        Private ReadOnly Property ITableQuery_Name() As String Implements ITableQuery.Name
            Get
                Return TableName
            End Get
        End Property

        ''' <summary>
        ''' "": a CDatabaseTable keeps no sort key.
        ''' </summary>
        Private ReadOnly Property ITableQuery_PrimColumn() As String Implements ITableQuery.PrimColumn
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' "": a CDatabaseTable keeps no sort key.
        ''' </summary>
        Private ReadOnly Property ITableQuery_SortColumn() As String Implements ITableQuery.SortColumn
            Get
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property ITableQuery_SortOrder() As ISortAndSearch_eSort Implements ITableQuery.SortOrder
            Get
                Return ISortAndSearch_eSort.None
            End Get
        End Property

        Private Function ITableQuery_Select(ByVal astrColumn As String, ByVal astrValue As String) As ITableQuery Implements ITableQuery.Select
            Dim aKeys As New Hashtable()
            Dim nRow As Integer = Find(astrColumn, astrValue, 0)
            While nRow <> -1
                aKeys(RowKey(ValuesOf(Me, nRow))) = True
                nRow = Find(astrColumn, astrValue, nRow + 1)
            End While
            Return CopyRows(aKeys, True)
        End Function

        Private Function ITableQuery_Union(ByVal aTable As ITableQuery) As ITableQuery Implements ITableQuery.Union
            Dim aResult As CDatabaseTable = CopyRows(New Hashtable(), False)
            Dim aKeys As Hashtable = KeysOf(Me)
            Dim nRow As Integer
            For nRow = 0 To aTable.RowCount - 1
                Dim strValues() As String = ValuesOf(aTable, nRow)
                Dim strKey As String = RowKey(strValues)
                If Not aKeys.ContainsKey(strKey) Then
                    aResult.AddRow(strValues)
                    aKeys(strKey) = True
                End If
            Next
            Return aResult
        End Function

        Private Function ITableQuery_Intersect(ByVal aTable As ITableQuery) As ITableQuery Implements ITableQuery.Intersect
            Return CopyRows(KeysOf(aTable), True)
        End Function

        Private Function ITableQuery_Complement(ByVal aTable As ITableQuery) As ITableQuery Implements ITableQuery.Complement
            Return CopyRows(KeysOf(aTable), False)
        End Function
#End Region
    End Class

End Namespace
