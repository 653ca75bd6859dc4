Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase

''' <summary>
''' State of one parser run: the stack of sources being parsed (table, column, parameter), the
''' stack of parameter relations followed (for cycle detection) and the stack of sub-parses
''' (table, "groups", block). Traces name this state, so a message tells where it arose.
''' </summary>
Public Class CParserContext

    ''' <summary>
    ''' One source frame: the table and column being parsed and the parameter of the cell. Each
    ''' may be Nothing or empty.
    ''' </summary>
    Private Class CSource
        Public m_Table As CDatabaseTable
        Public m_strColumn As String
        Public m_Param As CParameter

        Public Sub New(ByVal aTable As CDatabaseTable, ByVal astrColumn As String, ByVal aParam As CParameter)
            m_Table = aTable
            m_strColumn = astrColumn
            m_Param = aParam
        End Sub
    End Class

    Private Shared ReadOnly m_gBooleanProperties As String() = _
        {"PreEdit", "PostEdit", "PreRead", "PostRead", "PreWrite", "PostWrite"}
    Private Shared ReadOnly m_gObjectProperties As String() = {"View", "PARAMCLASS"}
    Private Const CCONTROL As String = "CONTROL"

    Private m_EventLog As IEventLog = Nothing
    Private m_Sources As New ArrayList          ' CSource, bottom frame first
    Private m_Relations As New ArrayList        ' relation strings, in push order
    Private m_SubParses As New Stack            ' names of the nested sub-parses
    Private m_bFailed As Boolean = False

    Public Sub New(ByVal aEventLog As IEventLog)
        m_EventLog = aEventLog
    End Sub

    Public ReadOnly Property EventLog() As IEventLog
        Get
            Return m_EventLog
        End Get
    End Property

    ''' <summary>
    ''' True when the last parsed cell gave an invalid dependence.
    ''' </summary>
    Public Property Failed() As Boolean
        Get
            Return m_bFailed
        End Get
        Set(ByVal Value As Boolean)
            m_bFailed = Value
        End Set
    End Property

    Public Sub PushSource(ByVal aTable As CDatabaseTable, ByVal astrColumn As String, ByVal aParam As CParameter)
        m_Sources.Add(New CSource(aTable, astrColumn, aParam))
    End Sub

    Public Sub PopSource()
        m_Sources.RemoveAt(m_Sources.Count - 1)
    End Sub

    Private ReadOnly Property TopSource() As CSource
        Get
            If (m_Sources.Count = 0) Then Return Nothing
            Return DirectCast(m_Sources(m_Sources.Count - 1), CSource)
        End Get
    End Property

    ''' <summary>
    ''' The parameter of the first pushed source: the parameter whose cell is parsed, even while
    ''' a referenced parameter is parsed on top of it. Nothing without sources or when the bottom
    ''' source is a table without parameter.
    ''' </summary>
    Public ReadOnly Property InitialParameter() As CParameter
        Get
            If (m_Sources.Count = 0) Then Return Nothing
            Return DirectCast(m_Sources(0), CSource).m_Param
        End Get
    End Property

    ''' <summary>
    ''' Pushes the relation and returns True, or returns False without pushing when the relation
    ''' is already on the stack (a cyclic reference).
    ''' </summary>
    Public Function TryPushRelation(ByVal astrRelation As String) As Boolean
        If m_Relations.Contains(astrRelation) Then Return False
        m_Relations.Add(astrRelation)
        Return True
    End Function

    Public Sub PopRelation()
        m_Relations.RemoveAt(m_Relations.Count - 1)
    End Sub

    ''' <summary>
    ''' The stacked relations in push order, for example "&amp;P2.Range.Max -> &amp;P1.Range.Min".
    ''' </summary>
    Public ReadOnly Property CallStack() As String
        Get
            Return String.Join(" -> ", DirectCast(m_Relations.ToArray(GetType(String)), String()))
        End Get
    End Property

    Public Sub StartSubParse(ByVal astrName As String)
        m_SubParses.Push(astrName)
    End Sub

    ''' <summary>
    ''' Ends the sub-parse astrName, which is the innermost one when starts and ends are paired.
    ''' </summary>
    Public Sub SubParseCompleted(ByVal astrName As String)
        If (m_SubParses.Count > 0) AndAlso (CStr(m_SubParses.Peek()) = astrName) Then m_SubParses.Pop()
    End Sub

    ''' <summary>
    ''' The return type a private function in the property must have: the column type of the
    ''' current source table when that is a CTrovisTable, else by the property's name: Boolean
    ''' for the Pre/Post actions, Object for View, PARAMCLASS and CONTROL..., String otherwise.
    ''' </summary>
    Public Function GetReturnType(ByVal astrProperty As String) As TypeCode
        Dim eType As TypeCode = TypeCode.Empty
        Dim aSource As CSource = TopSource
        If (aSource IsNot Nothing) AndAlso (TypeOf aSource.m_Table Is CTrovisTable) Then
            eType = DirectCast(aSource.m_Table, CTrovisTable).GetColType(astrProperty)
        End If
        If (eType <> TypeCode.Empty) Then Return eType

        If (Array.IndexOf(m_gBooleanProperties, astrProperty) <> -1) Then Return TypeCode.Boolean
        If (Array.IndexOf(m_gObjectProperties, astrProperty) <> -1) Then Return TypeCode.Object
        If astrProperty.StartsWith(CCONTROL) Then Return TypeCode.Object
        Return TypeCode.String
    End Function

    ''' <summary>
    ''' Names the current sub-parse, the table and column of the current source, the parameter
    ''' (aParam, else the source's) and the property, for example
    ''' "Block1, table Block1:ContextFree, column Range, parameter P1, property Range: ", or ""
    ''' when nothing is known.
    ''' </summary>
    Private Function GetLocation(ByVal aParam As CParameter, ByVal astrProperty As String) As String
        Dim aParts As New ArrayList
        If (m_SubParses.Count > 0) Then aParts.Add(CStr(m_SubParses.Peek()))
        Dim aSource As CSource = TopSource
        If (aSource IsNot Nothing) Then
            If (aSource.m_Table IsNot Nothing) Then aParts.Add("table " & aSource.m_Table.TableName)
            If (aSource.m_strColumn <> String.Empty) Then aParts.Add("column " & aSource.m_strColumn)
            If (aParam Is Nothing) Then aParam = aSource.m_Param
        End If
        If (aParam IsNot Nothing) Then aParts.Add("parameter " & aParam.Name)
        If (astrProperty <> String.Empty) Then aParts.Add("property " & astrProperty)
        If (aParts.Count = 0) Then Return String.Empty
        Return String.Join(", ", DirectCast(aParts.ToArray(GetType(String)), String())) & ": "
    End Function

    Public Sub TraceError(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrMessage As String)
        CTraceLog.TraceErrorCC(m_EventLog, "{0}{1}", GetLocation(aParam, astrProperty), astrMessage)
    End Sub

    Public Sub TraceError(ByVal astrMessage As String)
        TraceError(Nothing, String.Empty, astrMessage)
    End Sub

    Public Sub TraceWarning(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrMessage As String)
        CTraceLog.TraceWarningCC(m_EventLog, "{0}{1}", GetLocation(aParam, astrProperty), astrMessage)
    End Sub

    Public Sub TraceWarning(ByVal astrMessage As String)
        TraceWarning(Nothing, String.Empty, astrMessage)
    End Sub

    Public Sub TraceException(ByVal aException As Exception)
        CTraceLog.TraceErrorExceptionCC(m_EventLog, aException)
    End Sub
End Class
