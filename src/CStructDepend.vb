' Builds a structure argument whose members are parsed from the rows of a named structure table,
' one depend per item ID in a single-column depend table. It can stand in a private function's
' argument list, but it exposes its members through Dependences, not through FuncArgument.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.PrivateFunctions

Public Class CStructDepend : Inherits CProcessDepend : Implements IPrivateFunctionArg

	Private Const ITEMID As String = "Item ID"

	Private m_DependList As CProcessDependTable = Nothing
	Private m_strName As String = String.Empty

	Public Function Parse(ByVal aParser As CTrovisDependParser, ByVal aParam As CParameter, _
		ByVal astrStructure As String, ByVal astrProperty As String) As Boolean

		Dim OriginalTable As New CTrovisTable
		If Not OriginalTable.Open(aParser.Database, astrStructure) Then
			Dim strError As String = String.Format("structure {0} not defined", astrStructure)
			aParser.Context.TraceError(aParam, astrProperty, strError)
			Return False
		End If

		Dim DependTable As New CTrovisDependTable
		DependTable.Create(OriginalTable.RowCount, 1)

		Dim ValidRows As Integer = 0
		For i As Integer = 0 To DependTable.RowCount - 1
			Dim strID As String = OriginalTable.GetItemString(i, ITEMID)
			Dim Depend As CProcessDepend = aParser.ParseProperty(astrProperty, strID)
			' Independent depends that cannot serve as function arguments become the invalid
			' exemplar, so the error is traced for every bad row before Parse fails.
			If Depend.IsIndepend AndAlso Not TypeOf Depend Is IPrivateFunctionArg Then
				Dim strError As String = String.Format("structure {0} has an invalid argument {1}", astrStructure, strID)
				aParser.Context.TraceError(aParam, astrProperty, strError)
				Depend = CInvalidDepend.Exemplar
			End If
			DependTable.SetDepend(i, 0, Depend)
			If Depend IsNot CInvalidDepend.Exemplar Then ValidRows += 1
		Next

		' Any invalid row fails the whole parse, leaving the name and depend list unchanged.
		If ValidRows <> DependTable.RowCount Then Return False

		m_strName = astrStructure
		m_DependList = DependTable

		Return True
	End Function

	Public Overrides ReadOnly Property Name() As String
		Get
			Return String.Format("[STRUCT]{0}", m_strName)
		End Get
	End Property

	Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
		Get
			' Returns Nothing, so passing this object to AttachArgs turns the whole argument array
			' into Nothing.
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
		Get
			Return m_DependList
		End Get
	End Property

	Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
		Get
			Return Nothing
		End Get
	End Property

End Class
