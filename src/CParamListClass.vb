Imports ICS.Libraries.ProcessModel

''' <summary>
''' Parameter class whose values are the rows of a label table (COMBOBOX, TOGGLE). The conversion
''' depend names the table; the edit depend names the column pair "raw,display", e.g.
''' "Value,Name". A value is shown as the display cell of the row whose raw cell holds it. Without
''' an attached table, the parse provider parses the table on first use.
''' </summary>
Public Class CParamListClass
    Inherits CParameterClass

    Private m_LabelTable As CTrovisDependTable = Nothing
    Private m_nRawCol As Integer = -1
    Private m_nDispCol As Integer = -1
    Private m_Provider As IDependParseProvider = Nothing

    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aConversion As CProcessDepend, ByVal aEdit As CProcessDepend)
        MyBase.New(aParam, astrProperty, aEdit, aConversion)
    End Sub

    ''' <summary>
    ''' Returns Nothing for Nothing and for depends of other types.
    ''' </summary>
    Public Shared Shadows Function [TryCast](ByVal aDepend As CProcessDepend) As CParamListClass
        If Not TypeOf aDepend Is CParamListClass Then Return Nothing
        Return DirectCast(aDepend, CParamListClass)
    End Function

    ''' <summary>
    ''' Attaches the table when both columns of the pair exist in it; otherwise detaches any
    ''' previous table and returns False.
    ''' </summary>
    Public Function Attach(ByVal aLabelTable As CTrovisDependTable) As Boolean
        m_LabelTable = Nothing
        If aLabelTable Is Nothing Then Return False
        Dim strColumns() As String = EditDepend.Resolve(Nothing).ValueIfString.Split(","c)
        If strColumns.Length <> 2 Then Return False
        Dim nRawCol As Integer = aLabelTable.GetColIndex(strColumns(0))
        Dim nDispCol As Integer = aLabelTable.GetColIndex(strColumns(1))
        If nRawCol = -1 OrElse nDispCol = -1 Then Return False
        m_LabelTable = aLabelTable
        m_nRawCol = nRawCol
        m_nDispCol = nDispCol
        Return True
    End Function

    ''' <summary>
    ''' Set for just-in-time parsing: the label table is then parsed on first use.
    ''' </summary>
    Public Property Provider() As IDependParseProvider
        Get
            Return m_Provider
        End Get
        Set(ByVal Value As IDependParseProvider)
            m_Provider = Value
        End Set
    End Property

    ''' <summary>
    ''' The attached table; when none is attached and a provider is set, the table named by the
    ''' conversion depend is parsed and attached first. Nothing when there is no table.
    ''' </summary>
    Protected Overridable Function GetLabelTable() As CTrovisDependTable
        If m_LabelTable Is Nothing AndAlso m_Provider IsNot Nothing Then
            Attach(ParseLabelTable(ConversionDepend.Resolve(Nothing).ValueIfString))
        End If
        Return m_LabelTable
    End Function

    ''' <summary>
    ''' Parses the named table with a parser of the provider, as the parser does for label tables
    ''' (every cell, view properties). Nothing when the table does not exist.
    ''' </summary>
    Protected Function ParseLabelTable(ByVal astrTableName As String) As CTrovisDependTable
        If astrTableName = String.Empty Then Return Nothing
        Dim Parser As CTrovisDependParser = m_Provider.Create()
        Dim Table As CTrovisDependTable = Parser.ParseTable(astrTableName, String.Empty, True)
        m_Provider.Completed(Parser)
        Return Table
    End Function

    Protected Function RawValue(ByVal aTable As CTrovisDependTable, ByVal anRow As Integer) As CProcessValue
        Return aTable.GetDepend(anRow, m_nRawCol).Resolve(Nothing).Value
    End Function

    Protected Function DisplayText(ByVal aTable As CTrovisDependTable, ByVal anRow As Integer) As String
        Return aTable.GetItem(anRow, m_nDispCol)
    End Function

    ''' <summary>
    ''' The first row whose display text equals astrText, or -1.
    ''' </summary>
    Protected Function FindDisplay(ByVal aTable As CTrovisDependTable, ByVal astrText As String) As Integer
        Return aTable.FindLabel(m_nDispCol, astrText, 0)
    End Function

    ''' <summary>
    ''' The display text of the tag's current value, e.g. the label table name that a cascading
    ''' list reads from it.
    ''' </summary>
    Protected Overrides Function GetValue() As CProcessValue
        Return New CProcessValue(Format(m_ProcessTag.Value, Nothing), TypeCode.String)
    End Function

    ''' <summary>
    ''' The display text of the row whose raw cell holds aValue; the value's own text when there
    ''' is no such row or no table.
    ''' </summary>
    Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        If aValue.IsEmpty Then Return aValue.ToString
        Dim Table As CTrovisDependTable = GetLabelTable()
        If Table Is Nothing Then Return aValue.ToString
        Dim nRow As Integer = Table.FindValue(m_nRawCol, aValue, 0)
        If nRow = -1 Then Return aValue.ToString
        Return DisplayText(Table, nRow)
    End Function

    ''' <summary>
    ''' The raw value of the row whose display text is astrValue, in the parameter's data type;
    ''' CProcessValue.Empty when there is no such row or no table.
    ''' </summary>
    Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Dim Table As CTrovisDependTable = GetLabelTable()
        If Table Is Nothing Then Return CProcessValue.Empty
        Dim nRow As Integer = FindDisplay(Table, astrValue)
        If nRow = -1 Then Return CProcessValue.Empty
        Return New CProcessValue(RawValue(Table, nRow), GetDataType(aParameter))
    End Function

    ''' <summary>
    ''' One entry per row whose raw value lies in aRange (every row when the range is empty): the
    ''' raw value in the tag's data type and the display text. False without a table.
    ''' </summary>
    Public Overrides Function GetRawDispValues(ByVal aRange As CProcessRange, ByRef aValues As CProcessValue(), ByRef astrRawDispValues As String()) As Boolean
        Dim Table As CTrovisDependTable = GetLabelTable()
        If Table Is Nothing Then Return False
        Dim Values As New ArrayList
        Dim Texts As New ArrayList
        For nRow As Integer = 0 To Table.RowCount - 1
            Dim Raw As New CProcessValue(RawValue(Table, nRow), m_ProcessTag.DataType)
            If aRange Is Nothing OrElse aRange.IsEmpty OrElse aRange.IsBetween(Raw) Then
                Values.Add(Raw)
                Texts.Add(DisplayText(Table, nRow))
            End If
        Next
        aValues = CType(Values.ToArray(GetType(CProcessValue)), CProcessValue())
        astrRawDispValues = CType(Texts.ToArray(GetType(String)), String())
        Return True
    End Function

    ''' <summary>
    ''' Resolves the view-property cells (VISIBLE, LOCKED, WRITE, READ) of the row that holds the
    ''' tag's value, which enables or disables the parameters they name. Returns the number of
    ''' cells resolved.
    ''' </summary>
    Public Overrides Function ResolveViewProperties() As Integer
        Dim Table As CTrovisDependTable = GetLabelTable()
        If Table Is Nothing Then Return 0
        Return Table.ResolveViewProperties(m_ProcessTag.Value, m_nRawCol)
    End Function

End Class

''' <summary>
''' List class whose raw cells are bit masks (BITLIST): a value shows the display texts of all
''' rows whose bits are all set in it, joined by ",". A row with mask 0 matches only the value 0.
''' </summary>
Public Class CParamBitListClass
    Inherits CParamListClass

    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aConversion As CProcessDepend, ByVal aEdit As CProcessDepend)
        MyBase.New(aParam, astrProperty, aConversion, aEdit)
    End Sub

    Private Shared Function GetMask(ByVal aValue As CProcessValue, ByRef anMask As Long) As Boolean
        Dim dValue As Double = 0.0
        If aValue.GetConvertValue(dValue) = ICS.Libraries.Core.CVariantValue.eConvertValue.cvFailed Then Return False
        anMask = CLng(Math.Truncate(dValue))
        Return True
    End Function

    ''' <summary>
    ''' True when the row's mask is set in anValue.
    ''' </summary>
    Private Function IsRowSet(ByVal aTable As CTrovisDependTable, ByVal anRow As Integer, ByVal anValue As Long) As Boolean
        Dim nMask As Long = 0
        If Not GetMask(RawValue(aTable, anRow), nMask) Then Return False
        If nMask = 0 Then Return anValue = 0
        Return (anValue And nMask) = nMask
    End Function

    ''' <summary>
    ''' E.g. rows (1, "A"), (2, "B"), (4, "C") and value 5 give "A,C". A value no row matches
    ''' gives its own text.
    ''' </summary>
    Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        If aValue.IsEmpty Then Return aValue.ToString
        Dim Table As CTrovisDependTable = GetLabelTable()
        Dim nValue As Long = 0
        If Table Is Nothing OrElse Not GetMask(aValue, nValue) Then Return aValue.ToString
        Dim Texts As New ArrayList
        For nRow As Integer = 0 To Table.RowCount - 1
            If IsRowSet(Table, nRow, nValue) Then Texts.Add(DisplayText(Table, nRow))
        Next
        If Texts.Count = 0 Then Return aValue.ToString
        Return String.Join(",", CType(Texts.ToArray(GetType(String)), String()))
    End Function

    ''' <summary>
    ''' The OR of the masks of the rows named in the ","-separated text, in the parameter's data
    ''' type; CProcessValue.Empty when a name is unknown or there is no table.
    ''' </summary>
    Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Dim Table As CTrovisDependTable = GetLabelTable()
        If Table Is Nothing Then Return CProcessValue.Empty
        Dim nValue As Long = 0
        For Each strText As String In astrValue.Split(","c)
            Dim nRow As Integer = FindDisplay(Table, strText.Trim)
            Dim nMask As Long = 0
            If nRow = -1 OrElse Not GetMask(RawValue(Table, nRow), nMask) Then Return CProcessValue.Empty
            nValue = nValue Or nMask
        Next
        Return New CProcessValue(nValue, GetDataType(aParameter))
    End Function

    ''' <summary>
    ''' Resolves the view-property cells of every row set in the tag's value; returns the number
    ''' of cells resolved.
    ''' </summary>
    Public Overrides Function ResolveViewProperties() As Integer
        Dim Table As CTrovisDependTable = GetLabelTable()
        Dim nValue As Long = 0
        If Table Is Nothing OrElse Not GetMask(m_ProcessTag.Value, nValue) Then Return 0
        Dim nResolved As Integer = 0
        For nRow As Integer = 0 To Table.RowCount - 1
            If IsRowSet(Table, nRow, nValue) Then nResolved += Table.ResolveViewProperties(nRow, Nothing)
        Next
        Return nResolved
    End Function

End Class

''' <summary>
''' List class whose table name or column pair is not constant (e.g. "&amp;P1.Label" names the
''' table through P1's current display text). Both are resolved again on every use; the table is
''' taken from the parser's shared tables, or parsed through the provider, and attached again
''' when the name or the pair changed.
''' </summary>
Public Class CParamListDependClass
    Inherits CParamListClass

    Private m_Tables As Hashtable = Nothing
    Private m_Table As CTrovisDependTable = Nothing
    Private m_strTableName As String = String.Empty
    Private m_strColumns As String = String.Empty

    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aConversion As CProcessDepend, ByVal aEdit As CProcessDepend, ByVal aTables As Hashtable, ByVal aProvider As IDependParseProvider)
        MyBase.New(aParam, astrProperty, aConversion, aEdit)
        m_Tables = aTables
        Provider = aProvider
        aConversion.AddControlDepend(Me)
        aEdit.AddControlDepend(Me)
    End Sub

    Protected Overrides Function GetLabelTable() As CTrovisDependTable
        Dim strTableName As String = ConversionDepend.Resolve(Nothing).ValueIfString
        Dim strColumns As String = EditDepend.Resolve(Nothing).ValueIfString
        If m_Table IsNot Nothing AndAlso strTableName = m_strTableName AndAlso strColumns = m_strColumns Then
            Return m_Table
        End If
        m_strTableName = strTableName
        m_strColumns = strColumns
        Dim Table As CTrovisDependTable = CType(m_Tables(strTableName), CTrovisDependTable)
        If Table Is Nothing AndAlso Provider IsNot Nothing Then Table = ParseLabelTable(strTableName)
        m_Table = Nothing
        If Attach(Table) Then m_Table = Table
        Return m_Table
    End Function

End Class

''' <summary>
''' Parameter class of an external control (CONTROL): the edit depend is the function that
''' creates the control. Format and Parse are the base ones and never run the function.
''' </summary>
Public Class CParamControlClass
    Inherits CParameterClass

    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aFunction As CFunctionDepend)
        MyBase.New(aParam, astrProperty, aFunction, CNullDepend.Exemplar)
    End Sub

    Public Overrides ReadOnly Property IsControl() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
