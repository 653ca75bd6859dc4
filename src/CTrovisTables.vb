' Typed views over the tables of one device database. Each class opens its table either by type,
' through OpenTypeOf, or by name, through Open. It then reads cells by row and column constant
' with GetItemString, or maps one column's value to another's with GetRefString.
' CTrovisModelDatabase owns the main database and a second common database that it creates only in
' Open, so Open must run before GetTable or GetCommonTable. CTrovisJoinedTreeTable merges tree
' rows with directory, separator and parameter tables into one cached table. The parameter table
' also holds shared parsers for Class, Edit and Range text.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Diagnostics

Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.ProcessModel

Imports IXRIRIO.TurboDataSet

Public Class CTrovisSeparatorTable
	Inherits CTrovisTable
	Public Function Open(ByVal aDatabase As CTrovisDatabase) As Boolean
		' The SEPARATOR constant serves as the table name or type, and the base Open resolves it;
		' CTrovisJoinedTreeTable opens separator rows this way.
		Return MyBase.Open(aDatabase, SEPARATOR)
	End Function
End Class

Public Class CTrovisSDCTable
	Inherits CTrovisTable

	''' <summary>
	''' Items are recognised as SDC protocols only by this leading text, so "_SDC_" followed by
	''' anything passes IsProtocol.
	''' </summary>
	Public Const SDC As String = "_SDC_"
	Private Const DEVICE_DATA As String = "DEVICE_DATA"
	Public Const DEVICE_BUSY_RETRIES As String = "DEVICE_BUSY_RETRIES"
	Public Const DEVICE_BUSY_RETRIES_DELAY As String = "DEVICE_BUSY_RETRIES_DELAY"
	Public Const COMM_ERR_RETRIES As String = "COMM_ERR_RETRIES"
	Public Const DPV0_SETTINGS_FILE As String = "DPV0_SETTINGS_FILE"

	Public Overloads Shared Function IsProtocol(ByVal astrItem As String) As Boolean
		' A Nothing argument throws here, since StartsWith is called on the argument itself.
		Return astrItem.StartsWith(SDC)
	End Function
	Public Overloads Overrides Function Open(ByVal aModelDatabase As CModelDatabase, ByVal astrProtocol As String) As Boolean
		Return MyBase.Open(aModelDatabase, astrProtocol)
	End Function
	''' <summary>
	''' Looks up the row whose TYPE is DEVICE_DATA and takes its NAME; strResult starts empty, so
	''' the caller gets an empty string unless GetRefString writes a value.
	''' </summary>
	Public Function GetDeviceBase() As String
		Dim strResult As String = String.Empty
		GetRefString(TYPE, NAME, DEVICE_DATA, strResult)
		Return strResult
	End Function
	''' <summary>
	''' Same lookup as GetDeviceBase, keyed on the DPV0_SETTINGS_FILE type row.
	''' </summary>
	Public Function GetChannelBase() As String
		Dim strResult As String = String.Empty
		GetRefString(TYPE, NAME, DPV0_SETTINGS_FILE, strResult)
		Return strResult
	End Function
	''' <summary>
	''' General form of the two lookups above, with the caller choosing the TYPE key.
	''' </summary>
	Public Function GetNameOfType(ByVal astrID As String) As String
		Dim strResult As String = String.Empty
		GetRefString(TYPE, NAME, astrID, strResult)
		Return strResult
	End Function
End Class

Public Class CTrovisParameterTable
	Inherits CTrovisVerDependTable

	Public Const SHORTNAME As String = "ShortName"
	Public Const SHORTNAMED As String = "ShortNameD"
	Public Const COMMENTD As String = "CommentD"
	Public Const UNIT As String = "Unit"
	Public Const UNITD As String = "UnitD"
	Public Const [DEFAULT] As String = "Default"
	Public Const [CLASS] As String = "Class"
	Public Const CONVERSION As String = "Conversion"
	Public Const EDIT As String = "Edit"
	Public Const CVALUE As String = "VALUE"
	Public Const CSTRING As String = "STRING"
	Public Const CCOMBOBOX As String = "COMBOBOX"
	Public Const CTOGGLE As String = "TOGGLE"
	Public Const CACTION As String = "ACTION"
	Public Const CBITLIST As String = "BITLIST"

	''' <summary>
	''' FORMAT names the same "Edit" column as EDIT, so GetFormat and GetEdit read one cell.
	''' </summary>
	Public Const FORMAT As String = "Edit"
	Public Const PARAMCLASS As String = "PARAMCLASS"
	''' <summary>
	''' GetFormat treats an Edit value as a format only when it begins with this key.
	''' </summary>
	Public Const FORMATKEY As String = "%"

	''' <summary>
	''' Names that Open treats as a table type rather than a concrete table name; only PARAMETER is
	''' listed.
	''' </summary>
	Private Shared m_gVersionTypes() As String
	''' <summary>
	''' Column name and type pairs handed to the base through DataTypeTable, shared by every
	''' instance.
	''' </summary>
	Private Shared m_gColumnTypes() As TItem

	Public Const STATE As String = "State"
	Public Const PREREAD As String = "PreRead"
	Public Const PREEDIT As String = "PreEdit"
	Public Const PREWRITE As String = "PreWrite"
	Public Const POSTREAD As String = "PostRead"
	Public Const POSTEDIT As String = "PostEdit"
	Public Const POSTWRITE As String = "PostWrite"

	''' <summary>
	''' The shared constructor runs before the class is first used, so both arrays are filled before
	''' any Open or DataTypeTable call. The text columns are typed String, the six pre and post hook
	''' columns Boolean, and Conversion String.
	''' </summary>
	Shared Sub New()
		ReDim m_gVersionTypes(0)
		m_gVersionTypes(0) = PARAMETER
		' ReDim with upper bound 11 gives twelve slots, indices 0 to 11, one for each assignment
		' below.
		ReDim m_gColumnTypes(11)
		m_gColumnTypes(0) = New TItem(NAME, TypeCode.String)
		m_gColumnTypes(1) = New TItem(COMMENT, TypeCode.String)
		m_gColumnTypes(2) = New TItem([DEFAULT], TypeCode.String)
		m_gColumnTypes(3) = New TItem(RANGE, TypeCode.String)
		m_gColumnTypes(4) = New TItem(UNIT, TypeCode.String)
		m_gColumnTypes(5) = New TItem(PREEDIT, TypeCode.Boolean)
		m_gColumnTypes(6) = New TItem(POSTEDIT, TypeCode.Boolean)
		m_gColumnTypes(7) = New TItem(PREREAD, TypeCode.Boolean)
		m_gColumnTypes(8) = New TItem(POSTREAD, TypeCode.Boolean)
		m_gColumnTypes(9) = New TItem(PREWRITE, TypeCode.Boolean)
		m_gColumnTypes(10) = New TItem(POSTWRITE, TypeCode.Boolean)
		m_gColumnTypes(11) = New TItem(CONVERSION, TypeCode.String)
	End Sub
	Public Sub New()
	End Sub
	''' <summary>
	''' Wraps an existing data table without reopening anything; Select uses it to give a row subset
	''' the typed getters.
	''' </summary>
	Protected Sub New(ByVal aTable As CTurboDataTable)
		MyBase.new(aTable)
	End Sub
	''' <summary>
	''' Keeps only the parameters the tree refers to. Tree rows whose "From Table" is PARAMETER are
	''' projected to their "Item ID". Equal row counts are taken to mean every parameter is
	''' referenced, and the table comes back unchanged. Otherwise the IDs are joined with the
	''' parameter table, the key column is renamed to ID and the result is sorted. Example: ten
	''' parameters with three referenced in the tree gives a three-row joined table.
	''' </summary>
	Protected Shared Function GetParamTableFromTreeTable(ByVal aTreeTable As CTrovisTable, ByVal aParamTable As CTrovisTable) As CDatabaseTable

		Dim aSelection As CDatabaseTable
		Dim aParameterSelection As CDatabaseTable
		Dim aSelectCond As CSelectCondition = New CSelectEqual("From Table", PARAMETER)

		aSelection = aTreeTable.Select(aSelectCond, "Item ID")
		aParameterSelection = aSelection.Select(New String(0) {"Item ID"}, "Item ID", True)
		If (aParamTable.RowCount = aParameterSelection.RowCount) Then Return aParamTable
		' Assigning to the function name sets the return value; the rename and sort that follow
		' act on that same table before End Function returns it.
		GetParamTableFromTreeTable = aParameterSelection.Join(aParamTable, "Item ID", ID)
		GetParamTableFromTreeTable.RenameColName("Item ID", ID)
		GetParamTableFromTreeTable.Sort(ID)

	End Function
	''' <summary>
	''' Resolves the block name to its main type through the version table, and only PARAMETER
	''' blocks go on. A missing version table, another block type or a failed Open each yields
	''' Nothing.
	''' </summary>
	Protected Shared Function GetParamTableFromTreeTable(ByVal aDatabase As CTrovisDatabase, ByVal aTreeTable As CTrovisTable, ByVal astrBlock As String) As CDatabaseTable
		Dim aParameterTable As CTrovisParameterTable
		Dim strBlockType As String
		Dim aVersionTable As CTrovisVersionTable = aDatabase.GetThisVersionTable

		If (aVersionTable Is Nothing) Then Return Nothing
		strBlockType = aVersionTable.GetMainTypeOfTableName(astrBlock)
		If strBlockType <> PARAMETER Then Return Nothing
		aParameterTable = New CTrovisParameterTable
		If (Not aParameterTable.Open(aDatabase, astrBlock)) Then Return Nothing
		Return GetParamTableFromTreeTable(aTreeTable, aParameterTable)

	End Function
	Protected Overrides ReadOnly Property DataTypeTable() As TItem()
		Get
			' The base reads this array to learn the type of each column.
			Return m_gColumnTypes
		End Get
	End Property
	Protected Overrides Function CreateFrom(ByVal aTable As CDatabaseTable) As Boolean
	End Function
	''' <summary>
	''' Only an exact "COMBOBOX" or "TOGGLE" counts as a list class.
	''' </summary>
	Public Shared Overloads Function IsListClass(ByVal astrClass As String) As Boolean
		If astrClass <> CCOMBOBOX AndAlso astrClass <> CTOGGLE Then Return False
		Return True
	End Function
	Public Shared Overloads Function IsStringClass(ByVal astrClass As String) As Boolean
		' Anything starting with "STRING", such as "STRING[20]", or exactly "ACTION" is a string
		' class.
		If Not astrClass.StartsWith(CSTRING) AndAlso astrClass <> CACTION Then Return False
		Return True
	End Function
	Public Shared Overloads Function IsValueClass(ByVal astrClass As String) As Boolean
		Return (astrClass = CVALUE)
	End Function
	''' <summary>
	''' Returns 0 for a bare "STRING", the bracketed length for "STRING[n]", and -1 otherwise.
	''' Example: "STRING [32]" gives nStart 7, a prefix "STRING " that trims to "STRING", and nEnd
	''' 10, so "32" is parsed and 32 is returned. "STRINGX[3]" fails the prefix check and returns
	''' -1.
	''' </summary>
	Public Shared Function ParseStringPrecision(ByVal astrDefinition As String) As Integer
		Dim nStart As Integer
		Dim nEnd As Integer

		If astrDefinition = CSTRING Then Return 0
		If Not astrDefinition.StartsWith(CSTRING) Then Return -1
		nStart = astrDefinition.IndexOf("[")
		If nStart = -1 Then Return -1
		If astrDefinition.Substring(0, nStart).Trim <> CSTRING Then Return -1
		nEnd = astrDefinition.LastIndexOf("]")
		' The nEnd < nStart check rejects text whose last "]" comes before the "[".
		If (nEnd = -1) OrElse (nEnd < nStart) Then Return -1
		Try
			nStart += 1
			' Integer.Parse throws on empty or non-numeric content such as "STRING[]"; the
			' exception is swallowed and the function falls through to -1.
			Return Integer.Parse(astrDefinition.Substring(nStart, nEnd - nStart))
		Catch aEx As Exception
		End Try
		Return -1

	End Function
	''' <summary>
	''' Splits at the last comma: the text before it comes back through astrFormat and the text
	''' after it is parsed as the precision. Example: "%.2f,0.01" gives "%.2f" and 0.01. With no
	''' comma, the whole definition is the format and the result is 0. An unparsable tail gives -1.
	''' Double.Parse follows the current culture's decimal separator.
	''' </summary>
	Public Shared Function ParseValuePrecision(ByVal astrDefinition As String, ByRef astrFormat As String) As Double
		Dim nIndex As Integer
		Dim strPrecision As String
		Dim fPrecision As Double

		astrFormat = astrDefinition
		nIndex = astrDefinition.LastIndexOf(","c)
		If nIndex <> -1 Then
			astrFormat = astrDefinition.Substring(0, nIndex)
			strPrecision = astrDefinition.Substring(nIndex + 1)
			Try
				fPrecision = Double.Parse(strPrecision)
			Catch aEx As Exception
				fPrecision = -1
			End Try
		Else
			Return 0
		End If
		Return fPrecision

	End Function
	Public Shared Function PrepareRangeToParse(ByVal astrRange As String, ByVal astrClass As String) As String

		' delete all blanks
		If (astrRange = String.Empty) OrElse (astrRange = "#NDEF#") Then Return String.Empty
		astrRange = astrRange.Replace(" ", "")
		' Non-string classes only lose their blanks.
		If (Not astrClass.StartsWith(CSTRING)) Then Return astrRange
		' ".." separates range bounds and becomes a space here so that Split can cut the bounds
		' apart; ",,," is collapsed to one comma first.
		astrRange = astrRange.Replace("..", " ")
		astrRange = astrRange.Replace(",,,", ",")

		Dim astrConverted() As String = astrRange.Split(" "c)
		Dim i As Integer
		Dim j As Integer

		' Puts a comma between every character of each bound, then rejoins the bounds with "..".
		' Example: "AB..YZ" becomes "AB YZ", then "A,B" and "Y,Z", then "A,B..Y,Z".
		For i = 0 To astrConverted.Length - 1
			' The loop runs from the end down to 1 so each insert leaves the positions still to be
			' visited unshifted.
			For j = astrConverted(i).Length - 1 To 1 Step -1
				astrConverted(i) = astrConverted(i).Insert(j, ",")
			Next
		Next
		Return String.Join("..", astrConverted)

	End Function
	''' <summary>
	''' A name listed in m_gVersionTypes is opened as a type through OpenTypeOf; any other text is
	''' opened as a named table by the base.
	''' </summary>
	Public Overrides Function Open(ByVal aDatabase As CTrovisDatabase, ByVal astrNameOrType As String) As Boolean
		If Array.IndexOf(m_gVersionTypes, astrNameOrType) <> -1 Then
			Return Me.OpenTypeOf(aDatabase, astrNameOrType)
		End If
		Return MyBase.Open(aDatabase, astrNameOrType)
	End Function
	Public Overrides Function Open(ByVal aModelDatabase As CModelDatabase, ByVal astrNameOrType As String) As Boolean
		If Array.IndexOf(m_gVersionTypes, astrNameOrType) <> -1 Then
			Return Me.OpenTypeOf(aModelDatabase, astrNameOrType)
		End If
		Return MyBase.Open(aModelDatabase, astrNameOrType)
	End Function
	''' <summary>
	''' The overloads without a name always open the PARAMETER type.
	''' </summary>
	Public Overloads Function Open(ByVal aDatabase As CTrovisDatabase) As Boolean
		Return Me.OpenTypeOf(aDatabase, PARAMETER)
	End Function
	Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
		Return Me.OpenTypeOf(aModelDatabase, PARAMETER)
	End Function
	Public Overloads Function [Select](ByVal anRowList() As Integer) As CTrovisParameterTable
		' Re-wraps the base selection so the row subset keeps the parameter getters.
		Return New CTrovisParameterTable(MyBase.Select(anRowList).TurboDataTable)
	End Function
	Public ReadOnly Property Properties() As String()
		Get
			' The properties of a parameter are the table's column names.
			Return MyBase.ColumnNames
		End Get
	End Property
	Public Function GetShortName(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, SHORTNAME)
	End Function
	Public Function GetShortNameD(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, SHORTNAMED)
	End Function
	Public Function GetCommentD(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, COMMENTD)
	End Function
	Public Function GetUnit(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, UNIT)
	End Function
	Public Function GetUnitD(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, UNITD)
	End Function
	Public Function GetDefault(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, [DEFAULT])
	End Function
	Public Function GetClass(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, [CLASS])
	End Function
	Public Function GetConversion(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, CONVERSION)
	End Function
	Public Function GetEdit(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, EDIT)
	End Function
	Public Function GetFormat(ByVal anRow As Integer) As String
		' Returns the Edit text only when it starts with "%", for example "%5.1f"; any other
		' value, such as a list, gives an empty string. IsEditFormat builds on this.
		Dim strEdit As String

		strEdit = MyBase.GetItemString(anRow, EDIT)
		Return If(strEdit.StartsWith(FORMATKEY), strEdit, String.Empty)
	End Function
	Public Overloads Function IsListClass(ByVal anRow As Integer) As Boolean
		' Reads the row's Class cell and defers to the shared classifier.
		Return IsListClass(MyBase.GetItemString(anRow, [CLASS]))
	End Function
	Public Function IsEditFormat(ByVal anRow As Integer) As Boolean
		Return (GetFormat(anRow) <> String.Empty)
	End Function
	''' <summary>
	''' The state and hook getters return raw cell text, including the hook columns that
	''' DataTypeTable types as Boolean.
	''' </summary>
	Public Function GetState(ByVal anRow As Integer) As String
		Return Me.GetItemString(anRow, STATE)
	End Function
	Public Function GetPreRead(ByVal anRow As Integer) As String
		Return Me.GetItemString(anRow, PREREAD)
	End Function
	Public Function GetPreEdit(ByVal anRow As Integer) As String
		Return Me.GetItemString(anRow, PREEDIT)
	End Function
	Public Function GetPreWrite(ByVal anRow As Integer) As String
		Return Me.GetItemString(anRow, PREWRITE)
	End Function
	Public Function GetPostRead(ByVal anRow As Integer) As String
		Return Me.GetItemString(anRow, POSTREAD)
	End Function
	Public Function GetPostEdit(ByVal anRow As Integer) As String
		Return Me.GetItemString(anRow, POSTEDIT)
	End Function
	Public Function GetPostWrite(ByVal anRow As Integer) As String
		Return Me.GetItemString(anRow, POSTWRITE)
	End Function
End Class

Public Class CTrovisModelDatabase
	Inherits CModelDatabase

	Private Const DTMCOMMON As String = "DTMCommon"
	''' <summary>
	''' "_MAINPARAMTABLE" is the only table name routed to the common database.
	''' </summary>
	Private Shared m_Generics() As String = {"_MAINPARAMTABLE"}
	Private m_strRootPath As String = String.Empty
	Private m_Database As CTrovisDatabase = Nothing
	Private m_DictDesc As CDictionaryDesc = Nothing
	Private m_CommonBase As CTrovisDatabase = Nothing
	''' <summary>
	''' Tri-state exposed as IsUpDownloadDefined; this class only stores it.
	''' </summary>
	Private m_UseOrderColumns As New CTriState
	Protected m_EventLog As IEventLog = Nothing
	''' <summary>
	''' The database path is root path and file name joined by plain concatenation.
	''' </summary>
	Public Sub New(ByVal astrRootPath As String, ByVal astrFileName As String, ByVal aVersion As CVersionDesc, _
	  ByVal aDictDesc As CDictionaryDesc, ByVal aEventLog As IEventLog)
		MyBase.new()
		m_strRootPath = astrRootPath
		m_EventLog = aEventLog
		m_Database = New CTrovisDatabase(m_strRootPath & astrFileName, aVersion, m_EventLog)
		m_DictDesc = aDictDesc
	End Sub
	''' <summary>
	''' Shares the root path and event log of another model database but opens a different file,
	''' without a version description.
	''' </summary>
	Public Sub New(ByVal aModelDatabase As CTrovisModelDatabase, ByVal astrFileName As String, ByVal aDictDesc As CDictionaryDesc)
		MyBase.new()
		m_strRootPath = aModelDatabase.m_strRootPath
		m_EventLog = aModelDatabase.m_EventLog
		m_Database = New CTrovisDatabase(m_strRootPath & astrFileName, m_EventLog)
		m_DictDesc = aDictDesc
	End Sub
	Protected Overrides Function CreateLanguageTable() As CLanguageTable
		Return New CTrovisDictionary
	End Function
	''' <summary>
	''' Points the dictionary description at this model's database before returning it. The same
	''' description object is updated on each call, so the most recent caller's database is the one
	''' it holds.
	''' </summary>
	Protected Overrides Function GetLanguageDesc() As CLanguageDesc

		If m_DictDesc Is Nothing Then Return Nothing
		m_DictDesc.Database = m_Database
		Return m_DictDesc

	End Function
	Public Overloads Shared Function IsGeneric(ByVal astrBlockType As String) As Boolean
		Return (Array.IndexOf(m_Generics, astrBlockType) <> -1)
	End Function
	Public Property IsUpDownloadDefined() As CTriState
		Get
			Return m_UseOrderColumns
		End Get
		Set(ByVal Value As CTriState)
			m_UseOrderColumns = Value
		End Set
	End Property
	''' <summary>
	''' Opens a fresh main table on every read; False if it cannot be opened.
	''' </summary>
	Public ReadOnly Property IsJitParse() As Boolean
		Get
			Dim mainTable As New CTrovisMainTable

			If (Not mainTable.Open(m_Database)) Then Return False
			Return mainTable.IsJitParse

		End Get
	End Property
	Public ReadOnly Property Database() As CTrovisDatabase
		Get
			Return m_Database
		End Get
	End Property
	''' <summary>
	''' The main database must open first, because the common database is created from it.
	''' m_CommonBase stays Nothing until this point, and only then does the base Open run.
	''' </summary>
	Public Overrides Function Open() As Boolean

		If (Not m_Database.Open) Then Return False
		m_CommonBase = New CTrovisDatabase(m_Database, DTMCOMMON)
		Return MyBase.Open

	End Function
	Public Overrides Sub Close()
		m_Database.Close()
		' The Nothing check lets Close run on a model that was never opened.
		If m_CommonBase IsNot Nothing Then m_CommonBase.Close()
	End Sub
	Public Overrides ReadOnly Property IsOpen() As Boolean
		Get
			Return m_Database.IsOpen
		End Get
	End Property
	Public Overrides ReadOnly Property Name() As String
		Get
			Return m_Database.Name
		End Get
	End Property
	''' <summary>
	''' Generic names are opened from the common database, which is opened on demand, and all others
	''' from the main database. Nothing is returned when the open fails.
	''' </summary>
	Public Overrides Function GetTable(ByVal astrTableName As String) As CDatabaseTable

		Dim aTrovisTable As New CTrovisTable

		If IsGeneric(astrTableName) Then
			If Not m_CommonBase.Open() Then Return Nothing
			If aTrovisTable.Open(m_CommonBase, astrTableName) Then Return aTrovisTable
		Else
			If aTrovisTable.Open(m_Database, astrTableName) Then Return aTrovisTable
		End If
		Return Nothing

	End Function
	''' <summary>
	''' Tries the common database first, then falls back to the main one through TryOpen; Nothing if
	''' neither has the table.
	''' </summary>
	Public Overrides Function GetCommonTable(ByVal astrTableName As String) As CDatabaseTable
		Dim aTrovisTable As New CTrovisTable

		If m_CommonBase.Open() AndAlso aTrovisTable.Open(m_CommonBase, astrTableName) Then Return aTrovisTable
		If aTrovisTable.TryOpen(m_Database, astrTableName) Then Return aTrovisTable
		Return Nothing

	End Function
	Public Overrides ReadOnly Property VersionRange() As CProcessRange
		Get
			Dim aVersionTable As CTrovisVersionTable = m_Database.GetThisVersionTable

			' An empty range stands in when there is no version table.
			If (aVersionTable Is Nothing) Then Return New CProcessRange
			Return aVersionTable.VersionRange

		End Get
	End Property
	Public ReadOnly Property SingletonBlockName() As String
		Get
			Dim aVersionTable As CTrovisVersionTable = m_Database.GetThisVersionTable

			If (aVersionTable Is Nothing) Then Return Nothing
			' Name of the table whose main type is "_PARAMETER"; Nothing when there is no version
			' table.
			Return aVersionTable.GetTableNameOfMainType("_PARAMETER")

		End Get
	End Property
End Class

''' <summary>
''' Key and value rows in which TYPE names a setting and NAME holds its value; several lookups below
''' go through GetNameOfType.
''' </summary>
Public Class CTrovisMainTable
	Inherits CTrovisVerDependTable

	Public Const HELP As String = "HELP"
	Public Const INVALIDVERSION As String = "INVALIDVERSION"
	Public Const GLOBALVALIDATE As String = "GLOBALVALIDATE"
	Public Const DLLPRIVATE As String = "DLL_PRIVATE"
	Private Const ICONLIST As String = "ICONLIST"
	Private Const PROTOCOL As String = "PROTOCOL"
	Private Const JITPARSE As String = "JITPARSE"

	Public Sub New()
		MyBase.new()
	End Sub
	Public Function Open(ByVal aDatabase As CTrovisDatabase) As Boolean
		Return Me.OpenTypeOf(aDatabase, MAIN)
	End Function
	Public Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
		Return OpenTypeOf(aModelDatabase, MAIN)
	End Function
	Public Function GetNameOfType(ByVal astrType As String) As String
		Dim strResult As String = String.Empty
		GetRefString(TYPE, NAME, astrType, strResult)
		Return strResult
	End Function
	''' <summary>
	''' Selects rows with TYPE = PROTOCOL and, when a prefix is given, a NAME that starts with it.
	''' The names come back in selection order, or Nothing rather than an empty array when none
	''' match.
	''' </summary>
	Public Function GetProtocols(ByVal astrPrefix As String) As String()

		Dim aValueCond As CSelectCondition = New CSelectEqual(TYPE, PROTOCOL)
		Dim aProtocolTable As CTrovisTable
		Dim astrProtocols() As String
		Dim nRow As Integer

		If astrPrefix <> String.Empty Then aValueCond = New CSelectAnd(aValueCond, New CSelectStartsWith(NAME, astrPrefix))
		aProtocolTable = Me.Select(aValueCond, String.Empty)
		If aProtocolTable.RowCount = 0 Then Return Nothing
		ReDim astrProtocols(aProtocolTable.RowCount - 1)
		For nRow = 0 To astrProtocols.Length - 1
			astrProtocols(nRow) = aProtocolTable.GetItemString(nRow, NAME)
		Next
		Return astrProtocols

	End Function
	Public ReadOnly Property PrimProtocol() As String
		Get
			Dim astrProtocols() As String

			astrProtocols = GetProtocols(String.Empty)
			' Covers both the Nothing and the empty result, so a table without protocols gives an
			' empty string.
			If (astrProtocols Is Nothing) OrElse (astrProtocols.Length = 0) Then Return String.Empty
			Return astrProtocols(0)
		End Get
	End Property
	Public Function GetDllPrivate() As String
		Return GetNameOfType(DLLPRIVATE)
	End Function
	Public ReadOnly Property GlobalValidateRow() As Integer
		Get
			' Searches the TYPE column from row 0 for the GLOBALVALIDATE entry.
			Return Find(TYPE, GLOBALVALIDATE, 0)
		End Get
	End Property
	''' <summary>
	''' The icon table's name is the value of the ICONLIST row. An empty name or a failed Open gives
	''' Nothing.
	''' </summary>
	Public Function GetIconTable(ByVal aModelDatabase As CModelDatabase) As CTrovisIconTable

		Dim strIconTable As String = GetNameOfType(ICONLIST)
		Dim aIconTable As CTrovisIconTable

		If strIconTable = String.Empty Then Return Nothing
		aIconTable = New CTrovisIconTable
		If Not aIconTable.Open(aModelDatabase, strIconTable) Then Return Nothing
		Return aIconTable

	End Function
	Public ReadOnly Property IsJitParse() As Boolean
		Get
			' The NAME text of the JITPARSE row is handed to IsOn to decide the flag.
			Return IsOn(GetNameOfType(JITPARSE))
		End Get
	End Property
	Public Overrides Function GetColType(ByVal astrColumn As String) As TypeCode
		' Every column of the main table reports Boolean, whatever its name.
		Return TypeCode.Boolean
	End Function

End Class

''' <summary>
''' Maps level names and FDT user ids to the LevelID column.
''' </summary>
Public Class CTrovisLevelTable
	Inherits CTrovisVerDependTable
	Public Const LEVELID As String = "LevelID"
	Public Const FDTUSERID As String = "FDTLevelID"

	Public Sub New()
		MyBase.new()
	End Sub
	Public Shadows Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
		Return OpenTypeOf(aModelDatabase, LEVEL)
	End Function
	Public Function GetLevelID(ByVal anRow As Integer) As String
		Return GetItemString(anRow, LEVELID)
	End Function
	Public Function GetLevelOfName(ByVal astrName As String) As String
		Dim strResult As String = String.Empty

		GetRefString(NAME, LEVELID, astrName, strResult)
		Return strResult

	End Function
	Public Function GetLevelOfUserId(ByVal aUserId As Integer) As String
		Dim strResult As String = String.Empty

		' The integer id is turned into text with ToString so it can be compared with the text
		' held in the FDTLevelID column.
		GetRefString(FDTUSERID, LEVELID, aUserId.ToString(), strResult)
		Return strResult

	End Function
End Class

Public Class CTrovisLanguageTable
	Inherits CTrovisTable

	Public Const TEXTREF As String = "$"
	Private m_strLangId As String = String.Empty

	''' <summary>
	''' Text starting with "$" is a reference: the key is what follows it, trimmed, and the result
	''' is True. For example, "$ Title " gives "Title". Other text is returned unchanged as the key,
	''' with False.
	''' </summary>
	Public Shared Function IsTextRef(ByVal astrItem As String, ByRef astrKey As String) As Boolean

		If Not astrItem.StartsWith(TEXTREF) Then
			astrKey = astrItem
			Return False
		End If
		astrKey = astrItem.Substring(TEXTREF.Length).Trim()
		Return True

	End Function
	''' <summary>
	''' Logs the missing key and returns it prefixed with "?", so unresolved texts show up in the
	''' output instead of failing.
	''' </summary>
	Public Shared Function InvalidKey(ByVal aEventLog As IEventLog, ByVal astrKey As String) As String
		CTraceLog.TraceErrorCC(aEventLog, "language key {0} not found", TEXTREF & astrKey)
		Return ("?" & astrKey)
	End Function
	''' <summary>
	''' Returns at once when the same language is already open. Otherwise the new id is recorded
	''' before the language table is opened from a database beside this one. Only an exception
	''' restores the previous id. A plain False from the base Open leaves the new id stored.
	''' </summary>
	Public Shadows Function Open(ByVal aDatabase As CTrovisDatabase, ByVal astrFileName As String, ByVal astrLanguageId As String) As Boolean

		Dim strOldId As String
		Dim aLanguageDatabase As CTrovisDatabase
		Dim bResult As Boolean

		If (m_strLangId = astrLanguageId) AndAlso MyBase.IsOpen() Then Return True
		strOldId = m_strLangId
		m_strLangId = astrLanguageId
		Try
			aLanguageDatabase = aDatabase.GetDatabaseFromThisLocation(astrFileName)
			bResult = MyBase.Open(aLanguageDatabase, LANGUAGE)
		Catch aEx As Exception
			CTraceLog.TraceErrorExceptionCC(m_EventLog, aEx)
			GoTo OpenError
		End Try
		Return bResult

OpenError:

		m_strLangId = strOldId
		Return False

	End Function
	Public Function FindKey(ByVal astrKey As String) As Integer
		Return Me.Find(ID, astrKey, 0)
	End Function
	Public Function GetRefName(ByVal astrKey As String) As String

		Dim strName As String = String.Empty

		' Returns the NAME for the key, or the "?" placeholder from InvalidKey when the key is
		' missing.
		If (GetRefString(ID, NAME, astrKey, strName)) Then Return strName
		Return InvalidKey(m_EventLog, astrKey)

	End Function
	Public Function GetKey(ByVal anRow As Integer) As String
		Return GetID(anRow)
	End Function
	Public ReadOnly Property LanguageID() As String
		Get
			Return m_strLangId
		End Get
	End Property
End Class

Public Class CTrovisJoinedTreeTable
	Inherits CTrovisTreeTable

	''' <summary>
	''' Columns copied from directory rows into the joined table; separator and parameter rows
	''' contribute NAME only.
	''' </summary>
	Private Shared ReadOnly m_strProperties() As String = {NAME, "View", "State", "PreEdit", "PostEdit", "PreRead", "PostRead", "PreWrite", "PostWrite"}
	Private Shared m_strTableName As String = "GroupTable:Joined"
	Private Shared m_gColumnTypes() As TItem
	Sub New()
		MyBase.new()
	End Sub
	''' <summary>
	''' Types for the eight joined columns handed to the base through DataTypeTable.
	''' </summary>
	Shared Sub New()

		ReDim m_gColumnTypes(7)
		m_gColumnTypes(0) = New TItem(NAME, TypeCode.String)
		m_gColumnTypes(1) = New TItem("View", TypeCode.Object)
		m_gColumnTypes(2) = New TItem("PreEdit", TypeCode.Boolean)
		m_gColumnTypes(3) = New TItem("PostEdit", TypeCode.Boolean)
		m_gColumnTypes(4) = New TItem("PreRead", TypeCode.Boolean)
		m_gColumnTypes(5) = New TItem("PostRead", TypeCode.Boolean)
		m_gColumnTypes(6) = New TItem("PreWrite", TypeCode.Boolean)
		m_gColumnTypes(7) = New TItem("PostWrite", TypeCode.Boolean)

	End Sub
	Protected Overrides ReadOnly Property DataTypeTable() As TItem()
		Get
			Return m_gColumnTypes
		End Get
	End Property
	''' <summary>
	''' Returns the cached table when TryOpen finds it. Otherwise it builds the table. Directory
	''' rows of the tree are joined with all property columns, separator rows with NAME, and, for
	''' each block, parameter rows with NAME. The table is then sorted by ID and added to the
	''' database cache, so the next Create returns it through TryOpen. Any failed Open gives
	''' Nothing, and an exception is logged before Nothing is returned.
	''' </summary>
	Public Overloads Shared Function Create(ByVal aDatabase As CTrovisDatabase, ByVal astrBlocks() As String) As CTrovisJoinedTreeTable

		Dim aJoinedTable As CTrovisJoinedTreeTable
		Dim aTreeTable As CTrovisTreeTable
		Dim aTreeSelection As CTrovisTable
		Dim aDirectorySelectCond As CSelectCondition
		Dim aParameterSelectCond As CSelectCondition
		Dim aDirectoryTable As CTrovisDirectoryTable
		Dim astrOutPutCols() As String
		Dim aJoinedSelection As CDatabaseTable
		Dim aSeparatorTable As CTrovisSeparatorTable
		Dim nBlock As Integer
		Dim aParamTable As CTrovisParameterTable
		Dim aParamSelection As CTrovisTable

		Try
			aJoinedTable = New CTrovisJoinedTreeTable
			If aJoinedTable.TryOpen(aDatabase, m_strTableName) Then Return aJoinedTable
			aTreeTable = New CTrovisTreeTable
			If Not aTreeTable.Open(aDatabase) Then Return Nothing

			astrOutPutCols = m_strProperties
			' The property columns are added to the tree table before any selection so the
			' directory join can output them.
			aTreeTable.AddCols(astrOutPutCols)
			aDirectorySelectCond = New CSelectEqual(FROMTABLE, DIRECTORY)
			aTreeSelection = aTreeTable.Select(aDirectorySelectCond, String.Empty)
			aDirectoryTable = New CTrovisDirectoryTable
			If Not aDirectoryTable.Open(aDatabase) Then Return Nothing
			aJoinedSelection = aTreeSelection.Join(aDirectoryTable, ITEMID, ID, astrOutPutCols)
			' Defines the table's columns from the first join, and later AddTable calls append
			' rows under those columns.
			aJoinedTable.[New](m_strTableName, aJoinedSelection.ColumnNames)
			aJoinedTable.AddTable(aJoinedSelection)

			aDirectorySelectCond = New CSelectEqual(FROMTABLE, SEPARATOR)
			aTreeSelection = aTreeTable.Select(aDirectorySelectCond, String.Empty)
			aSeparatorTable = New CTrovisSeparatorTable
			If Not aSeparatorTable.Open(aDatabase) Then Return Nothing
			astrOutPutCols = New String(0) {NAME}
			aJoinedSelection = aTreeSelection.Join(aSeparatorTable, ITEMID, ID, astrOutPutCols)
			aJoinedTable.AddTable(aJoinedSelection)

			For nBlock = 0 To astrBlocks.Length - 1
				aParamTable = New CTrovisParameterTable
				If Not aParamTable.Open(aDatabase, astrBlocks(nBlock)) Then Return Nothing
				aParameterSelectCond = New CSelectEqual(FROMTABLE, PARAMETER)
				' The same tree selection is joined with each block's parameter table, so a tree
				' row enters only for IDs present in that block.
				aParamSelection = aTreeTable.Select(aParameterSelectCond, String.Empty)
				astrOutPutCols = New String(0) {NAME}
				aJoinedSelection = aParamSelection.Join(aParamTable, ITEMID, ID, astrOutPutCols)
				aJoinedTable.AddTable(aJoinedSelection)
			Next
			' Sorting after all appends interleaves directory, separator and parameter rows by ID.
			aJoinedTable.Sort(ID)
			aJoinedTable.DatabaseCache = aDatabase
			aDatabase.AddTableToCache(aJoinedTable)
			Return aJoinedTable
		Catch aEx As Exception
			CTraceLog.TraceErrorExceptionCC(aDatabase.EventLog, aEx)
		End Try
		Return Nothing

	End Function
	Public Overloads Shared Function Create(ByVal aModelDatabase As CTrovisModelDatabase, ByVal astrBlocks() As String) As CTrovisJoinedTreeTable
		Return Create(aModelDatabase.Database, astrBlocks)
	End Function
	Public Overloads Function Open(ByVal aDatabase As CTrovisDatabase) As Boolean
		Return MyBase.Open(aDatabase, m_strTableName)
	End Function

End Class

Public Class CTrovisIconTable
	Inherits CTrovisTable

	Public Sub New()
		MyBase.new()
	End Sub

End Class

Public Class CTrovisFunctionTable
	Inherits CTrovisVerDependTable

	Public Const FILENAME As String = "Filename"
	Public Const [STRUCTURE] As String = "Structure"

	Public Sub New()
		MyBase.New()
	End Sub
	Public Function Open(ByVal aDatabase As CTrovisDatabase) As Boolean
		' Opens the FUNCTION type table; rows carry Filename and Structure columns.
		Return OpenTypeOf(aDatabase, [FUNCTION])
	End Function
	Public Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
		Return OpenTypeOf(aModelDatabase, [FUNCTION])
	End Function
	''' <summary>
	''' Shadows hides the base member of the same name, so the base version is reached only through
	''' a base-typed reference.
	''' </summary>
	Public Shadows Function GetFileName(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, FILENAME)
	End Function
	Public Function GetStructure(ByVal anRow As Integer) As String
		Return MyBase.GetItemString(anRow, [STRUCTURE])
	End Function

End Class
