Imports MIDETRA.DTM.PrivateFunctions
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase


''' <summary>
''' Holds the language, user level, communication, action and instance info through setters.
''' Configuration, logging, messages and paths are left to derived classes.
''' </summary>
Public MustInherit Class CAppEnvironment
	Implements IAppEnvironment
	#Region "Member Variables"
	Private m_strLanguage As String = String.Empty
	Private m_nUserLevel As Integer = 0
	Private m_strSystemTag As String = String.Empty
	Private m_strVersionInformation As String = String.Empty
	Private m_ComServer As ICommunication = Nothing
	Private m_CurrentAction As TCurrentAction = TCurrentAction.ACTION_UNDEFINED
	#End Region
	
	#Region "Construction"
	''' <summary>
	''' Leaves the language empty and the user level at 0 until the setters are called.
	''' </summary>
	Protected Sub New()
	End Sub 'New
	
	Public Sub New(ByVal astrLanguage As String, ByVal anUserLevel As Integer)
		m_strLanguage = astrLanguage
		m_nUserLevel = anUserLevel
	End Sub 'New
	#End Region
	
	#Region "Public Methods"
	Public Sub SetAction(ByVal aAction As TCurrentAction)
		m_CurrentAction = aAction
	End Sub 'SetAction
	
	Public Sub SetUserLevel(ByVal anUserLevel As Integer)
		m_nUserLevel = anUserLevel
	End Sub 'SetUserLevel
	
	Public Sub SetLanguageId(ByVal astrLanguageId As String)
		m_strLanguage = astrLanguageId
	End Sub 'SetLanguageId
	
	Public Sub SetCommunication(ByVal aCommunication As ICommunication)
		m_ComServer = aCommunication
	End Sub 'SetCommunication
	
	Public Sub SetInstanceInfo(ByVal astrSystemTag As String, ByVal astrVersionInformation As String)
		m_strSystemTag = astrSystemTag
		m_strVersionInformation = astrVersionInformation
	End Sub 'SetInstanceInfo
	
	Public MustOverride Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object Implements IAppEnvironment.GetConfigValue
	
	Public MustOverride Sub LogErrorMessage(ByVal a_strMessage As String) Implements IAppEnvironment.LogErrorMessage
	
	Public MustOverride Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As System.Windows.Forms.MessageBoxButtons, ByVal a_Icon As System.Windows.Forms.MessageBoxIcon, ByVal a_defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult Implements IAppEnvironment.ShowMessage
	
	Public MustOverride ReadOnly Property PrivateDialogEnabled() As Boolean Implements IAppEnvironment.PrivateDialogEnabled
	
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Get the name of the main DLL loaded by the executive program without extension (such as MidetraDtmProcessComponent.dll)
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public MustOverride ReadOnly Property MainAssemblyName() As String Implements IAppEnvironment.MainAssemblyName
	
	
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Get the path to the application home directory
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public MustOverride ReadOnly Property AppPath() As String Implements IAppEnvironment.AppPath
	
	''' <summary>
	''' The base class has no event log and returns Nothing. Derived classes override this to supply
	''' one.
	''' </summary>
	Public Overridable ReadOnly Property EventLog() As IEventLog Implements IAppEnvironment.EventLog
		Get
			Return Nothing
		End Get
	End Property 'EventLog
	#End Region
	
	#Region "IAppEnvironment Interface"
	''' -----------------------------------------------------------------------------
	''' <summary>
	'''	Module which handles communication.
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public ReadOnly Property Communication() As ICommunication Implements IAppEnvironment.Communication
		Get
			Communication = m_ComServer
		End Get
	End Property 'Communication
	
	''' -----------------------------------------------------------------------------
	''' <summary>
	'''	Module which handles communication with @CLASS components.
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl
		Get
			ApplicationRemoteControl = Nothing
		End Get
	End Property 'ApplicationRemoteControl
	
	''' -----------------------------------------------------------------------------
	''' <summary>
	'''	actual action (only Component editor)
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public ReadOnly Property CurrentAction() As TCurrentAction Implements IAppEnvironment.CurrentAction
		Get
			CurrentAction = m_CurrentAction
		End Get
	End Property 'CurrentAction
	
	''' -----------------------------------------------------------------------------
	''' <summary>
	'''	actual language in which data is stored
	''' </summary>
	''' -----------------------------------------------------------------------------
	Public ReadOnly Property Language() As String Implements IAppEnvironment.Language
		Get
			Language = m_strLanguage
		End Get
	End Property 'Language
	
	''' <summary>
	''' This base class never reports a phase other than PHASE_UNDEFINED.
	''' </summary>
	Public ReadOnly Property OperationPhase() As TOperationPhase Implements IAppEnvironment.OperationPhase
		Get
			OperationPhase = TOperationPhase.PHASE_UNDEFINED
		End Get
	End Property 'OperationPhase
	
	Public ReadOnly Property UserLevel() As Integer Implements IAppEnvironment.UserLevel
		Get
			UserLevel = m_nUserLevel
		End Get
	End Property 'UserLevel
	
	Public ReadOnly Property SystemTag() As String Implements IAppEnvironment.SystemTag
		Get
			SystemTag = m_strSystemTag
		End Get
	End Property 'SystemTag
	
	Public ReadOnly Property VersionInformationName() As String Implements IAppEnvironment.VersionInformationName
		Get
			VersionInformationName = m_strVersionInformation
		End Get
	End Property 'VersionInformationName
	
	Public Overridable Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IAppEnvironment.GetObjectFromToken
		GetObjectFromToken = Nothing
	End Function 'GetObjectFromToken
	#End Region
	
End Class


''' -----------------------------------------------------------------------------
''' <summary>
'''     Keeps track of changes in the current depends and informs the model.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class CViewPropertyDepend
	Inherits CProcessDepend
	Implements IViewPropertyDepend
	
	Private m_Property As String = String.Empty
	Private m_DependList As CTrovisDependTable = Nothing
	Private m_bEnabled() As Boolean = Nothing
	
	Public Sub New()
		MyBase.New ()
	End Sub 'New
	
	''' <summary>
	''' The work here is the side effect of SetEnabled on each row's view. The returned value is
	''' always empty. The first invalid row ends the walk, so rows after it are not applied. An
	''' exception in one row is traced and the next row is still tried.
	''' </summary>
	Protected Overrides Function GetValue() As CProcessValue
		If m_DependList IsNot Nothing Then
			Dim nIndex As Integer
			For nIndex = 0 To m_DependList.RowCount - 1
				Try
					Dim depend As CProcessDepend = m_DependList.GetDepend(nIndex, 0)
					If depend Is CInvalidDepend.Exemplar Then
						Return CProcessValue.Empty
					End If
					Dim view As IViewProperty = DirectCast(depend, IViewProperty)
					view.SetEnabled(m_Property, m_bEnabled(nIndex))
				Catch ex As Exception
					CTraceLog.TraceErrorException(ex)
				End Try
			Next nIndex
		End If
		Return CProcessValue.Empty
	End Function 'GetValue
	
	''' <summary>
	''' Each comma-separated entry is one condition. A leading "+" enables and "-" disables the
	''' property, and an entry with no sign counts as "+". A one-character entry keeps no operator
	''' and so counts as disabled. Example: "+ab,-cd,ef" gives conditions ab, cd, ef with flags
	''' true, false, true.
	''' </summary>
	Public Function Parse(ByVal aParser As CTrovisDependParser, ByVal astrProperty As String, ByVal astrRelation As String) As Boolean
		Dim strConds As String() = astrRelation.Split(New Char(){","c})
		Dim table As New CTrovisDependTable()
		table.Create(strConds.Length, 1)
		m_Property = astrProperty
		ReDim m_bEnabled(strConds.Length - 1)
		Dim nRow As Integer
		For nRow = 0 To table.RowCount - 1
			Dim strCond As String = strConds(nRow)
			Dim strOperator As String = String.Empty
			If strCond.Length > 1 Then
				strOperator = strCond.Substring(0, 1)
				If strOperator = "-" OrElse strOperator = "+" Then
					strCond = strCond.Substring(1)
				Else
					strOperator = "+"
				End If
			End If
			' Anything that does not parse to an IViewProperty is traced and stored as
			' CInvalidDepend.Exemplar. The row and its flag are still kept, so row indexes stay
			' aligned with m_bEnabled, and Parse still returns True.
			Dim depend As CProcessDepend = aParser.ParseProperty(astrProperty, strCond)
			If TypeOf depend Is IViewProperty = False Then
				Dim strMessage As String = [String].Format("property {0} has an invalid argument {1} at {2}", astrProperty, strCond, nRow.ToString)
				aParser.Context.TraceError(Nothing, astrProperty, strMessage)
				depend = CInvalidDepend.Exemplar
			End If
			table.SetDepend(nRow, 0, depend)
			m_bEnabled(nRow) = (strOperator = "+")
		Next nRow
		m_DependList = table
		Return True
	End Function 'Parse
	#Region "IViewPropertyDepend Interface"
	Private ReadOnly Property [Property]() As String Implements IViewPropertyDepend.Property
		Get
			[Property] = m_Property
		End Get
	End Property 'Property
	#End Region
	
End Class 'CViewPropertyDepend


''' -----------------------------------------------------------------------------
''' <summary>
'''     Keeps track of Versions.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class CVersionDepend
	Inherits CProcessPropDepend
	
	Public Sub New(ByVal astrName As String, ByVal aDepend As CProcessDepend)
		MyBase.New (astrName, aDepend)
	End Sub 'New
	
End Class 'CVersionDepend


''' <summary>
''' A depend table parsed from one database table, with one depend per cell and column names kept
''' alongside. Select, Find and Join operate on the depends.
''' </summary>
Public Class CTrovisDependTable
	Inherits CProcessDependTable
	Implements ITableQuery
	
	'/// <TAG type="string">Name of the table</TAG>
	Private m_strName As String = String.Empty
	'/// <TAG type="string[]">column names</TAG>
	Private m_strColNames() As String = Nothing
	'/// <TAG type="bool">Is set to true if this table contains view propertie</TAG>
	Private m_bIsViewDepend As Boolean = False
	
	Public Sub New()
		MyBase.New ()
	End Sub 'New
	
	'''	<summary>Creates a copy of "this" to which all rows and columns of the
	'''	passed query belong to.</summary>
	Private Function CreateFrom(ByVal aQuery As ArrayList) As CTrovisDependTable
		Dim depends As New CTrovisDependTable()
		depends.Create(aQuery.Count, m_strColNames)
		Dim nRow As Integer
		For nRow = 0 To aQuery.Count - 1
			Dim nIndex As Integer = CInt(aQuery.Item(nRow))
			Dim nCol As Integer
			For nCol = 0 To ColCount - 1
				depends.SetDepend(nRow, nCol, GetDepend(nIndex, nCol))
			Next nCol
		Next nRow
		
		Return depends
	End Function 'CreateFrom
	
	'''	<summary>Looks up the value of the passed row/column and parses the
	'''	corresponding dependency.</summary>
	Private Function ParseColumn(ByVal aParser As CTrovisDependParser, ByVal aTable As CDatabaseTable, ByVal astrColumn As String, ByVal anCol As Integer, ByVal abIsViewProperty As Boolean) As Boolean
		Dim nCount As Integer = 0
		Dim nRow As Integer
		For nRow = 0 To aTable.RowCount - 1
			Dim strValue As String = aTable.GetItemString(nRow, anCol)
			Dim depend As CProcessDepend = aParser.ParseProperty(astrColumn, strValue, abIsViewProperty)
			SetDepend(nRow, anCol, depend)
			If depend IsNot CInvalidDepend.Exemplar Then
				nCount += 1
			End If
			If abIsViewProperty AndAlso m_bIsViewDepend = False Then
				m_bIsViewDepend = TypeOf depend Is IViewPropertyDepend
			End If
		Next nRow 'nRow
		Return (nCount = aTable.RowCount)
	End Function 'ParseColumn
	
	''' <summary>
	''' Compares by reference (Is), so an equal but separate depend object is not found.
	''' </summary>
	Private Function FindDepend(ByVal anCol As Integer, ByVal aDepend As CProcessDepend) As Integer
		Dim nRow As Integer
		For nRow = 0 To RowCount - 1
			If GetDepend(nRow, anCol) Is aDepend Then
				Return nRow
			End If
		Next nRow
		Return - 1
	End Function 'FindDepend
	
	''' <summary>
	''' Columns this table lacks and invalid cells are skipped. The return value counts only the
	''' depends actually resolved. A conditional depend is first narrowed with the arguments
	''' (condition value, "Value", column name) before it is resolved.
	''' </summary>
	Private Function ResolveDepends(ByVal anRow As Integer, ByVal astrColumns() As String, ByVal aCondValue As CProcessValue) As Integer
		Dim nResolved As Integer = 0
		Dim value As CProcessValue
		Dim nCol As Integer
		For nCol = 0 To astrColumns.Length - 1
			Dim nIndex As Integer = GetColIndex(astrColumns(nCol))
			If nIndex <> -1 Then
				Dim depend As CProcessDepend = GetDepend(anRow, nIndex)
				If depend IsNot CInvalidDepend.Exemplar Then
					If aCondValue IsNot Nothing AndAlso depend.IsConditional Then
						Dim args() As CProcessValue = New CProcessValue(){aCondValue, New CProcessValue("Value"), New CProcessValue(astrColumns(nCol))}
						depend = depend.GetCondition(args)
					End If
					depend = depend.Resolve(Nothing)
					value = depend.Value
					nResolved = nResolved + 1
				End If
			End If
		Next nCol
		Return nResolved
	End Function 'ResolveDepends
	
	''' <summary>Creates a new depend list</summary>
	Public Overloads Function Create(ByVal anRows As Integer, ByVal astrColNames() As String) As Boolean
		m_strColNames = astrColNames
		MyBase.Create(anRows, astrColNames.Length)
	End Function 'Create
	
	Public Overloads Function GetItem(ByVal anRow As Integer, ByVal astrColumn As String) As String
		Dim nIndex As Integer = GetColIndex(astrColumn)
		If nIndex = - 1 Then
			Return String.Empty
		End If
		Return GetItem(anRow, nIndex)
	End Function 'GetItem
	
	''' <summary>
	''' Finds the first row whose astrColumn cell equals astrLookup, then returns that row's
	''' astrRefColumn cell. Example: with rows (Id=1, Name=X) and (Id=2, Name=Y), GetRefItem("Id",
	''' "Name", "2") gives "Y". An unknown column or a value that is not found gives an empty
	''' string.
	''' </summary>
	Public Function GetRefItem(ByVal astrColumn As String, ByVal astrRefColumn As String, ByVal astrLookup As String) As String
		Dim nCol As Integer = GetColIndex(astrColumn)
		Dim nRefCol As Integer = GetColIndex(astrRefColumn)
		If nCol = - 1 OrElse nRefCol = - 1 Then
			Return String.Empty
		End If
		Dim nRow As Integer = FindLabel(nCol, astrLookup, 0)
		If nRow = - 1 Then
			Return String.Empty
		End If
		Return GetItem(nRow, nRefCol)
	End Function 'GetRefItem
	
	''' <summary>
	''' Finds the row whichs cell matches the given value.
	''' </summary>
	''' <param name="astrColumn">Name of the desired column in the depend list.</param>
	''' <param name="aValue">The value a cell has to match.</param>
	''' <param name="anRow">The index of the first row that is searched.</param>
	''' <returns>The index of the row found or -1, if no row was found.</returns>
	Public Overloads Function FindValue(ByVal astrColumn As String, ByVal aValue As CProcessValue, ByVal anRow As Integer) As Integer
		Dim nCol As Integer = GetColIndex(astrColumn)
		If nCol = - 1 Then
			Return - 1
		End If
		Return FindValue(nCol, aValue, anRow)
	End Function 'FindValue
	
	''' <summary>
	''' Finds the row whichs cell matches the given value.
	''' </summary>
	''' <param name="astrColumn">Name of the desired column in the depend list.</param>
	''' <param name="astrValue">The value a cell has to match.</param>
	''' <param name="anRow">The index of the first row that is searched.</param>
	''' <returns>The index of the row found or -1, if no row was found.</returns>
	Public Overloads Function FindValue(ByVal astrColumn As String, ByVal astrValue As String, ByVal anRow As Integer) As Integer
		Dim nCol As Integer = GetColIndex(astrColumn)
		If nCol = - 1 Then
			Return - 1
		End If
		Return FindLabel(nCol, astrValue, anRow)
	End Function 'FindValue
	
	''' <summary>Gets a copy of a subset of this table.</summary>
	Public Overridable Function [Select](ByVal aCondition As CSelectCondition, ByVal astrSortColumn As String) As CTrovisDependTable
		' An empty table returns a new empty table even when the condition is empty.
		If RowCount = 0 Then
			Return CreateFrom(New ArrayList())
		End If
		' An empty condition returns this table itself, not a copy. Changes to that result
		' therefore change this table.
		If aCondition.IsEmpty Then
			Return Me
		End If
		Try
			Dim result As CTriState = CTriState.FALSE
			Dim aRows As New ArrayList()
			Dim nRow As Integer
			For nRow = 0 To RowCount - 1
				result = aCondition.Execute(Me, nRow)
				If result.IsTrue Then
					aRows.Add(nRow)
				End If
				' A null result from the condition ends the scan. Rows matched before it are still
				' returned.
				If result.IsNull Then
					Exit For
				End If
			Next nRow
			Return CreateFrom(aRows)
		Catch ex As Exception
			CTraceLog.TraceErrorException(ex)
		End Try
		Return CreateFrom(New ArrayList())
	End Function 'Select
	
	''' <summary>Gets a copy of a subset of this table.</summary>
	Public Overridable Function [Select](ByVal astrColumns() As String, ByVal astrSortColumn As String) As CTrovisDependTable
		Dim nColCount As Integer
		' The upper bound is astrColumns.Length, which leaves one spare slot beyond the names that
		' can be matched.
		Dim nIndexes(astrColumns.Length) As Integer
		nColCount = 0
		Dim nCol As Integer
		For nCol = 0 To astrColumns.Length - 1
			Dim nColIndex As Integer = Array.IndexOf(m_strColNames, astrColumns(nCol))
			If nColIndex <> - 1 Then
				nIndexes(nColCount) = nColIndex
				nColCount = nColCount + 1
			End If
		Next nCol
		Dim depends As New CTrovisDependTable()
		depends.Create(RowCount, New String(nColCount - 1) {})
		Dim nIndex As Integer
		For nIndex = 0 To nColCount - 1
			depends.m_strColNames(nIndex) = m_strColNames(nIndexes(nIndex))
		Next nIndex
		Dim nRow As Integer
		For nRow = 0 To RowCount - 1
			For nIndex = 0 To nColCount - 1
				depends.SetDepend(nRow, nIndex, GetDepend(nRow, nIndexes(nIndex)))
			Next nIndex
		Next nRow
		Return depends
	End Function 'Select
	
	''' <summary>Gets the next row number that matches the condition.</summary>
	Public Overridable Function Find(ByVal aCondition As CSelectCondition, ByVal anRow As Integer) As Integer
		If aCondition.IsEmpty Then
			Return - 1
		End If
		Try
			Dim nRow As Integer
			Dim result As CTriState
			For nRow = anRow To RowCount - 1
				result = aCondition.Execute(Me, nRow)
				If result.IsTrue Then
					Return nRow
				End If
				If result.IsNull Then
					Return - 1
				End If
			Next nRow
		Catch ex As Exception
			CTraceLog.TraceErrorException(ex)
		End Try
		Return - 1
	End Function 'Find
	
	''' <summary>Joins the passed table with this one.</summary>
	Public Overridable Function Join(ByVal aTable As CTrovisDependTable, ByVal astrSrcColumn As String, ByVal astrDstColumn As String, ByVal astrColumns() As String) As CTrovisDependTable
		If Array.IndexOf(astrColumns, astrSrcColumn) <> - 1 OrElse Array.IndexOf(astrColumns, astrDstColumn) <> - 1 Then
			Return Nothing
		End If
		Dim nColumns As Integer = ColCount
		Dim astrNames(nColumns + astrColumns.Length) As String
		Array.Copy(m_strColNames, astrNames, nColumns)
		Dim nIndex As Integer
		For nIndex = 0 To astrColumns.Length - 1
			If Array.IndexOf(m_strColNames, astrColumns(nIndex)) = - 1 Then
				astrNames(nColumns) = astrColumns(nIndex)
				nColumns = nColumns + 1
			End If
		Next nIndex 'nIndex
		Dim joined As New CTrovisDependTable()
		joined.Create(RowCount, New String(nColumns - 1) {})
		For nIndex = 0 To joined.m_strColNames.Length - 1
			joined.m_strColNames(nIndex) = astrNames(nIndex)
		Next nIndex 'nIndex
		Dim nRow, nCol, nSrcCol, nDstCol As Integer
		For nRow = 0 To RowCount - 1
			For nCol = 0 To ColCount - 1
				joined.SetDepend(nRow, nCol, GetDepend(nRow, nCol))
			Next nCol 'nCol
		Next nRow 'nRow
		nSrcCol = aTable.GetColIndex(astrSrcColumn)
		nDstCol = joined.GetColIndex(astrDstColumn)
		For nCol = 0 To astrColumns.Length - 1
			Dim nSrcColIndex As Integer = aTable.GetColIndex(astrColumns(nCol))
			Dim nDstColIndex As Integer = joined.GetColIndex(astrColumns(nCol))
			For nRow = 0 To aTable.RowCount - 1
				' Keys are matched by object identity through FindDepend, not by value. Only the
				' first joined row holding the same depend object receives the value. Rows with no
				' matching key are left unset by this loop.
				Dim key As CProcessDepend = aTable.GetDepend(nRow, nSrcCol)
				Dim nDstRow As Integer = joined.FindDepend(nDstCol, key)
				If nDstRow <> - 1 Then
					Dim value As CProcessDepend = aTable.GetDepend(nRow, nSrcColIndex)
					joined.SetDepend(nDstRow, nDstColIndex, value)
				End If
			Next nRow 'nRow
		Next nCol 'nCol
		Return joined
	End Function 'Join
	
	''' <summary>Joins the columns of the passed table to this table.</summary>
	Public Overridable Function Join(ByVal aTable As CTrovisDependTable, ByVal astrSrcColumn As String, ByVal astrDstColumn As String) As CTrovisDependTable
		Return Join(aTable, astrSrcColumn, astrDstColumn, Array.FindAll(aTable.m_strColNames, Function(astrName) astrName <> astrSrcColumn AndAlso astrName <> astrDstColumn))
	End Function 'Join
	
	''' <summary>Create a dependency for each field of the table</summary>
	Public Function Parse(ByVal aParser As CTrovisDependParser, ByVal aTable As CDatabaseTable, ByVal abIsViewProperty As Boolean) As Boolean
		If aTable Is Nothing OrElse aTable.IsOpen = False Then
			Return False
		End If
		m_strName = aTable.TableName
		m_strColNames = aTable.ColumnNames
		Create(aTable.RowCount, aTable.ColCount)
		Dim bReturn As Boolean = True
		Dim nCol As Integer
		For nCol = 0 To aTable.ColCount - 1
			Dim strColumn As String = aTable.GetColName(nCol)
			' The parser context names the current table and column while this column is parsed.
			' The push and pop must stay paired around the call.
			aParser.Context.PushSource(aTable, strColumn, Nothing)
			' And is used instead of AndAlso so that every column is parsed even after one fails.
			' The overall result is False if any cell did not parse.
			bReturn = bReturn And ParseColumn(aParser, aTable, strColumn, nCol, abIsViewProperty)
			aParser.Context.PopSource()
		Next nCol 'nCol
		Return bReturn
	End Function 'Parse
	
	''' <summary>Create a dependency for each field of the table</summary>
	Public Function Parse(ByVal aParser As CTrovisDependParser, ByVal aTable As CDatabaseTable) As Boolean
		Return Parse(aParser, aTable, False)
	End Function 'Parse
	
	''' <summary>
	'''	Create a dependency for each field in the column of the passed table
	'''	Only the columns of the first table that is parse are parsed
	''' </summary>
	Public Function ParseColumn(ByVal aParser As CTrovisDependParser, ByVal aTable As CDatabaseTable, ByVal astrColumn As String) As Boolean
		If aTable Is Nothing OrElse aTable.ColExists(astrColumn) = False Then
			Return False
		End If
		If m_strName <> String.Empty Then
			If m_strName <> aTable.TableName Then
				Return False
			End If
		Else
			m_strName = aTable.TableName
			m_strColNames = aTable.ColumnNames
			Create(aTable.RowCount, aTable.ColCount)
		End If
		Dim nColumn As Integer = GetColIndex(astrColumn)
		Return ParseColumn(aParser, aTable, astrColumn, nColumn, False)
	End Function 'ParseColumn
	
	''' <summary>
	'''	Create a dependency for all fields in all columns that are not already parsed
	'''	Only the columns of the first tabel that are parsed are parsed
	''' </summary>
	Public Function ParseUnresolved(ByVal aParser As CTrovisDependParser, ByVal aTable As CDatabaseTable) As Boolean
		If m_strName = String.Empty Then
			Return Parse(aParser, aTable)
		Else
			If aTable Is Nothing OrElse m_strName <> aTable.TableName Then
				Return False
			End If
		End If
		Dim nRow As Integer
		For nRow = 0 To aTable.RowCount - 1
			Dim nCol As Integer
			For nCol = 0 To aTable.ColCount - 1
				If GetDepend(nRow, nCol) Is Nothing Then
					SetDepend(nRow, nCol, aParser.ParseConst(aTable.GetItemString(nRow, nCol)))
				End If
			Next nCol 'nCol
		Next nRow 'nRow
		Return True
	End Function 'ParseUnresolved
	
	Public ReadOnly Property IsViewProperty() As Boolean
		Get
			Return m_bIsViewDepend
		End Get
	End Property 'IsViewProperty
	
	''' <summary>
	''' If no row holds aValue in column anValueCol, nothing is resolved and 0 is returned.
	''' </summary>
	Public Function ResolveViewProperties(ByVal aValue As CProcessValue, ByVal anValueCol As Integer) As Integer
		Dim nRow As Integer = FindValue(anValueCol, aValue)
		If nRow = - 1 Then
			Return 0
		End If
		Return ResolveDepends(nRow, CViewProperties.PROPERTIES, Nothing)
	End Function 'ResolveViewProperties
	
	Public Function ResolveViewProperties(ByVal anRow As Integer, ByVal aCondValue As CProcessValue) As Integer
		' -1 is accepted as "no row" and resolves nothing.
		If anRow = - 1 Then
			Return 0
		End If
		Return ResolveDepends(anRow, CViewProperties.PROPERTIES, aCondValue)
	End Function 'ResolveViewProperties
	
	''' <summary>Create a Collection out of all used dependencies per row</summary>
	Public Function ResolveToCollection(ByVal astrKeyColumn As String, ByVal astrValueColumn As String) As Hashtable
		Dim nKeyCol As Integer = GetColIndex(astrKeyColumn)
		Dim nValueCol As Integer = GetColIndex(astrValueColumn)
		If nKeyCol = - 1 OrElse nValueCol = - 1 Then
			Return New Hashtable()
		End If
		Dim coll As New Hashtable(RowCount)
		Dim nRow As Integer
		For nRow = 0 To RowCount - 1
			Dim key As CProcessDepend = GetDepend(nRow, nKeyCol)
			Dim value As CProcessDepend = GetDepend(nRow, nValueCol)
			If key IsNot Nothing AndAlso value IsNot Nothing Then
				key = key.Resolve(Nothing)
				value = value.Resolve(Nothing)
				' The first row of a key wins.
				If Not coll.ContainsKey(key.Value) Then coll.Add(key.Value, value.Value)
			End If
		Next nRow 'nRow
		Return coll
	End Function 'ResolveToCollection
	
	''' <summary>Gets the name of the column with the passed index
	''' </summary>
	Public Overrides Function GetColName(ByVal anCol As Integer) As String
		If anCol >= 0 AndAlso anCol < m_strColNames.Length Then
			Return m_strColNames(anCol)
		Else
			Return CStr(anCol)
		End If
	End Function 'GetColName
	
	#Region "ITableQuery Members"
	''' <summary>The name of this query (i.e. the table name).</summary>
	Public Overrides ReadOnly Property Name() As String Implements ITableQuery.Name
		Get
			Return m_strName
		End Get
	End Property 'Name
	
	''' <summary>Name of the column which this query is sorted on.</summary>
	Public ReadOnly Property PrimColumn() As String Implements ITableQuery.PrimColumn
		Get
			Return String.Empty
		End Get
	End Property 'PrimColumn
	
	''' <summary>Name of the column which must serve as the
	'''	secondary sort key.</summary>
	Public ReadOnly Property SortColumn() As String Implements ITableQuery.SortColumn
		Get
			Return String.Empty
		End Get
	End Property 'SortColumn
	
	''' <summary>Sort order used in this query.</summary>
	Public Overloads ReadOnly Property SortOrder() As ISortAndSearch_eSort Implements ITableQuery.SortOrder
		Get
		End Get
	End Property 'SortOrder
	
	
	''' <summary>Number of rows in the table.</summary>
	Public Overloads ReadOnly Property RowCount() As Integer Implements ITableQuery.RowCount
		
		Get
			Return MyBase.RowCount
		End Get
	End Property 'RowCount
	
	''' <summary>Index of the column with the passed name.</summary>
	Public Overrides Function GetColIndex(ByVal astrName As String) As Integer Implements ITableQuery.GetColIndex
		Dim nCol As Integer
		For nCol = 0 To m_strColNames.Length - 1
			If m_strColNames(nCol) = astrName Then
				Return nCol
			End If
		Next nCol 'nCol
		Return - 1
	End Function 'GetColIndex
	
	''' <summary>Value at row and column address in table.
	''' </summary>
	Public Overridable Function GetItemString(ByVal anRow As Integer, ByVal anCol As Integer) As String Implements ITableQuery.GetItemString
		Return GetItem(anRow, anCol)
	End Function 'GetItemString
	
	''' <summary>Gets a new table containing the result of the selection.
	''' </summary>
	Public Function [Select](ByVal astrColumn As String, ByVal astrValue As String) As ITableQuery Implements ITableQuery.Select
	End Function 'Select
	
	''' <summary>Combines the table with @(aTable) to a new table.
	''' The union contains the rows of @(this) and all rows of @(aTable) which
	''' do not exist in @(this) (union without redundancy).</summary>
	Public Function Union(ByVal aTable As ITableQuery) As ITableQuery Implements ITableQuery.Union
	End Function 'Union
	
	''' <summary>Combines the table with @(aTable) to a new table.
	''' The intersection contains only the rows which exist in both tables
	''' @(this) and @(aTable).</summary>
	Public Function Intersect(ByVal aTable As ITableQuery) As ITableQuery Implements ITableQuery.Intersect
	End Function 'Intersect
	
	''' <summary>Combines the table with @(aTable) to a new table.
	''' The complement or difference contains all rows of @(this) which do not
	''' exist in table @(aTable).</summary>
	Public Function Complement(ByVal aTable As ITableQuery) As ITableQuery Implements ITableQuery.Complement
	End Function 'Complement
	
	
	''' <summary>
	''' Adds a header line of tab-separated column names ending in vbCr, and counts it as one extra
	''' row in anRows.
	''' </summary>
	Public Overrides Function Dump(ByRef anRows As Integer, ByRef anCols As Integer) As String
		Dim strDump As String = String.Empty
		Dim nCol As Integer
		For nCol = 0 To m_strColNames.Length - 2
			strDump = strDump & m_strColNames(nCol) & vbTab
		Next nCol
		strDump = strDump & m_strColNames(m_strColNames.Length - 1) & vbCr
		strDump = strDump & MyBase.Dump(anRows, anCols)
		anRows = anRows + 1
		Return strDump
	End Function 'Dump
	#End Region
	
End Class 'CTrovisDependTable


''' <summary>
'''     Helper class for direct resolving of depends.
''' </summary>
Public Class CTrovisDependRecord
	
	'/// <TAG type="CTrovisDependTable">the object containing the depends of the current line</TAG>
	Private m_DependTable As CTrovisDependTable = Nothing
	'/// <TAG type="int">the current line of the database</TAG>
	Private m_nRow As Integer = - 1
	
	Private Sub New()
	End Sub 'New
	
	''' <summary>
	''' A row outside 0 to RowCount-1 leaves the record unbound. Every accessor then returns its
	''' empty or invalid result.
	''' </summary>
	Public Sub New(ByVal aDependTable As CTrovisDependTable, ByVal anRow As Integer)
		MyBase.New ()
		If anRow >= 0 AndAlso anRow < aDependTable.RowCount Then
			m_DependTable = aDependTable
			m_nRow = anRow
		End If
	End Sub 'New
	
	Public Function GetItem(ByVal astrColumn As String) As String
		If m_DependTable Is Nothing OrElse m_nRow = - 1 Then
			Return String.Empty
		End If
		Return m_DependTable.GetItem(m_nRow, astrColumn)
	End Function 'GetItem
	
	''' <summary>
	''' An unbound record gives CInvalidDepend.Exemplar, while an unknown column gives
	''' CNullDepend.Exemplar, so callers can tell the two cases apart.
	''' </summary>
	Public Function GetDepend(ByVal astrColumn As String) As CProcessDepend
		If m_DependTable Is Nothing OrElse m_nRow = - 1 Then
			Return CInvalidDepend.Exemplar
		End If
		Dim nIndex As Integer = m_DependTable.GetColIndex(astrColumn)
		If nIndex = - 1 Then
			Return CNullDepend.Exemplar
		End If
		Return m_DependTable.GetDepend(m_nRow, nIndex)
	End Function 'GetDepend
	
	Public Function Dump(ByRef anCols As Integer) As String
		anCols = 0
		If m_DependTable Is Nothing OrElse m_nRow = - 1 Then
			Return String.Empty
		End If
		Return m_DependTable.DumpRow(m_nRow, anCols)
	End Function 'Dump
	
End Class 'CTrovisDependRecord
