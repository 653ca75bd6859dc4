' A small stand-in for the outside library ICS.Libraries.ProcessModel: the dependency classes
' (CProcessDepend and its plain subclasses, CProcessDependTable, CProcessDependList), only what
' this project calls.
Imports ICS.Libraries.Core

Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' Base of every dependency. A depend either is final (GetDepend returns Me) or forwards to
    ''' another depend; Resolve follows the forwarding to the final depend. Value is evaluated on
    ''' every read.
    ''' </summary>
    Public MustInherit Class CProcessDepend

        Private m_ControlDepends As New ArrayList()

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' GetValue(), evaluated again on every read.
        ''' </summary>
        Public ReadOnly Property Value() As CProcessValue
            Get
                Return GetValue()
            End Get
        End Property

        ''' <summary>
        ''' The value of the resolved depend; Empty when this depend is itself final.
        ''' </summary>
        Protected Overridable Function GetValue() As CProcessValue
            Dim Depend As CProcessDepend = Resolve(Nothing)
            If Depend Is Me Then Return CProcessValue.Empty
            Return Depend.Value
        End Function

        ''' <summary>
        ''' Evaluates with argument values handed over by UnpackArgValues; Empty when they are not
        ''' accepted.
        ''' </summary>
        Public Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
            If UnpackArgValues(argValues) Then Return GetValue()
            Return CProcessValue.Empty
        End Function

        Protected Overridable Function UnpackArgValues(ByVal argValues() As CProcessValue) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The next depend on the way to the final one; Me when this depend is final.
        ''' </summary>
        Protected Overridable Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
            Return Me
        End Function

        ''' <summary>
        ''' The final depend, never Nothing. A Nothing on the way, or a cycle, gives
        ''' CInvalidDepend.Exemplar.
        ''' </summary>
        Public Function Resolve(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
            Dim Trace As CProcessDependList = ResolvedTrace(aPrecDepend)
            Return Trace(Trace.Count - 1)
        End Function

        ''' <summary>
        ''' Every depend that Resolve visits, Me first and the final depend last. Each GetDepend
        ''' call gets the depend visited before as aPrecDepend.
        ''' </summary>
        Public Function ResolvedTrace(ByVal aPrecDepend As CProcessDepend) As CProcessDependList
            Dim Trace As New CProcessDependList()
            Dim PrecDepend As CProcessDepend = aPrecDepend
            Dim Current As CProcessDepend = Me
            Do
                Trace.Add(Current)
                Dim NextDepend As CProcessDepend = Current.GetDepend(PrecDepend)
                If NextDepend Is Current Then Return Trace
                If NextDepend Is Nothing OrElse Trace.Contains(NextDepend) Then
                    Trace.Add(CInvalidDepend.Exemplar)
                    Return Trace
                End If
                PrecDepend = Current
                Current = NextDepend
            Loop
        End Function

        ''' <summary>
        ''' True for constants, which need no resolution.
        ''' </summary>
        Public Overridable ReadOnly Property IsIndepend() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property IsValid() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The text of Value when it is a String, else "".
        ''' </summary>
        Public ReadOnly Property ValueIfString() As String
            Get
                Dim CurrentValue As CProcessValue = Value
                If CurrentValue.IsString Then Return CurrentValue.ToAnsiString()
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property Name() As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Public Overridable ReadOnly Property IsConditional() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The depend that applies under the given condition arguments; Me here.
        ''' </summary>
        Public Overridable Function GetCondition(ByVal aArgs() As CProcessValue) As CProcessDepend
            Return Me
        End Function

        ''' <summary>
        ''' Registers a depend that is controlled by this one (kept once).
        ''' </summary>
        Public Overridable Sub AddControlDepend(ByVal aDepend As CProcessDepend)
            If Not m_ControlDepends.Contains(aDepend) Then m_ControlDepends.Add(aDepend)
        End Sub

        ''' <summary>
        ''' The return types this depend accepts; Nothing accepts any.
        ''' </summary>
        Public Overridable ReadOnly Property DataTypes() As TypeCode()
            Get
                Return Nothing
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A constant value.
    ''' </summary>
    Public Class CConstDepend
        Inherits CProcessDepend

        Private m_Value As CProcessValue

        Public Sub New(ByVal aValue As CVariantValue)
            m_Value = New CProcessValue(aValue)
        End Sub

        Public Sub New(ByVal aValue As CProcessValue)
            m_Value = aValue
        End Sub

        Public Sub New(ByVal anValue As Integer)
            m_Value = New CProcessValue(CObj(anValue))
        End Sub

        Public Sub New(ByVal anValue As Long)
            m_Value = New CProcessValue(CObj(anValue))
        End Sub

        Public Sub New(ByVal afValue As Double)
            m_Value = New CProcessValue(CObj(afValue))
        End Sub

        Public Sub New(ByVal astrValue As String)
            m_Value = New CProcessValue(astrValue, TypeCode.String)
        End Sub

        Protected Overrides Function GetValue() As CProcessValue
            Return m_Value
        End Function

        Public Overrides ReadOnly Property IsIndepend() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return m_Value.ToString()
            End Get
        End Property

    End Class

    ''' <summary>
    ''' "No dependency": resolves to itself and has the Empty value.
    ''' </summary>
    Public NotInheritable Class CNullDepend
        Inherits CProcessDepend

        Public Shared ReadOnly Exemplar As New CNullDepend()

        Private Sub New()
        End Sub

        Protected Overrides Function GetValue() As CProcessValue
            Return CProcessValue.Empty
        End Function

        Public Overrides ReadOnly Property IsIndepend() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub AddControlDepend(ByVal aDepend As CProcessDepend)
        End Sub

    End Class

    ''' <summary>
    ''' An invalid dependency: resolves to itself, is not valid and has the Empty value.
    ''' </summary>
    Public NotInheritable Class CInvalidDepend
        Inherits CProcessDepend

        Public Shared ReadOnly Exemplar As New CInvalidDepend()

        Private Sub New()
        End Sub

        Protected Overrides Function GetValue() As CProcessValue
            Return CProcessValue.Empty
        End Function

        Public Overrides ReadOnly Property IsIndepend() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub AddControlDepend(ByVal aDepend As CProcessDepend)
        End Sub

    End Class

    ''' <summary>
    ''' Base of the depends bound to one process tag.
    ''' </summary>
    Public MustInherit Class CProcessTagDepend
        Inherits CProcessDepend

        Protected m_ProcessTag As CProcessTag

        Protected Sub New(ByVal aTag As CProcessTag)
            m_ProcessTag = aTag
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return m_ProcessTag.Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The current value of its tag, read on every access.
    ''' </summary>
    Public Class CProcessValueDepend
        Inherits CProcessTagDepend

        Public Sub New(ByVal aTag As CProcessTag)
            MyBase.New(aTag)
        End Sub

        Protected Overrides Function GetValue() As CProcessValue
            Return m_ProcessTag.Value
        End Function

    End Class

    ''' <summary>
    ''' A named property that forwards to the given depend.
    ''' </summary>
    Public Class CProcessPropDepend
        Inherits CProcessDepend

        Private m_strName As String
        Private m_Depend As CProcessDepend

        Public Sub New(ByVal astrName As String, ByVal aDepend As CProcessDepend)
            m_strName = astrName
            m_Depend = aDepend
        End Sub

        Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
            Return m_Depend
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return m_strName
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The depends that Resolve visited, in order.
    ''' </summary>
    Public Class CProcessDependList

        Private m_Depends As New ArrayList()

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Depends.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CProcessDepend
            Get
                Return DirectCast(m_Depends(anIndex), CProcessDepend)
            End Get
        End Property

        Friend Sub Add(ByVal aDepend As CProcessDepend)
            m_Depends.Add(aDepend)
        End Sub

        Friend Function Contains(ByVal aDepend As CProcessDepend) As Boolean
            Return m_Depends.Contains(aDepend)
        End Function

    End Class

    ''' <summary>
    ''' A grid of depends; a cell that was never set is Nothing.
    ''' </summary>
    Public Class CProcessDependTable

        Private m_Depends(,) As CProcessDepend = New CProcessDepend(-1, -1) {}

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Replaces the grid by anRows x anCols empty cells.
        ''' </summary>
        Public Function Create(ByVal anRows As Integer, ByVal anCols As Integer) As Boolean
            m_Depends = New CProcessDepend(anRows - 1, anCols - 1) {}
            Return True
        End Function

        Public ReadOnly Property RowCount() As Integer
            Get
                Return m_Depends.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property ColCount() As Integer
            Get
                Return m_Depends.GetLength(1)
            End Get
        End Property

        Public Function GetDepend(ByVal anRow As Integer, ByVal anCol As Integer) As CProcessDepend
            Return m_Depends(anRow, anCol)
        End Function

        Public Sub SetDepend(ByVal anRow As Integer, ByVal anCol As Integer, ByVal aDepend As CProcessDepend)
            m_Depends(anRow, anCol) = aDepend
        End Sub

        ''' <summary>
        ''' The text of the cell's resolved value ("#NDEF#" when it has none); "" for an unset
        ''' cell.
        ''' </summary>
        Public Function GetItem(ByVal anRow As Integer, ByVal anCol As Integer) As String
            Dim Depend As CProcessDepend = m_Depends(anRow, anCol)
            If Depend Is Nothing Then Return String.Empty
            Return Depend.Resolve(Nothing).Value.ToString()
        End Function

        ''' <summary>
        ''' The first row from anRow on whose GetItem text in column anCol equals astrLabel; -1 if
        ''' none.
        ''' </summary>
        Public Function FindLabel(ByVal anCol As Integer, ByVal astrLabel As String, ByVal anRow As Integer) As Integer
            For nRow As Integer = anRow To RowCount - 1
                If GetItem(nRow, anCol) = astrLabel Then Return nRow
            Next
            Return -1
        End Function

        Public Function FindValue(ByVal anCol As Integer, ByVal aValue As CProcessValue) As Integer
            Return FindValue(anCol, aValue, 0)
        End Function

        ''' <summary>
        ''' The first row from anRow on whose resolved cell value, converted to aValue's type,
        ''' equals aValue; -1 if none. An empty aValue matches only a cell without value.
        ''' </summary>
        Public Function FindValue(ByVal anCol As Integer, ByVal aValue As CProcessValue, ByVal anRow As Integer) As Integer
            For nRow As Integer = anRow To RowCount - 1
                Dim Depend As CProcessDepend = m_Depends(nRow, anCol)
                If Depend IsNot Nothing Then
                    Dim CellValue As CProcessValue = Depend.Resolve(Nothing).Value
                    If CellValue.IsEmpty = aValue.IsEmpty AndAlso _
                            aValue.Equals(New CProcessValue(CellValue, aValue.DataType)) Then Return nRow
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The column whose GetColName equals astrName; -1 if none.
        ''' </summary>
        Public Overridable Function GetColIndex(ByVal astrName As String) As Integer
            For nCol As Integer = 0 To ColCount - 1
                If GetColName(nCol) = astrName Then Return nCol
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The column number as text; this table has no column names.
        ''' </summary>
        Public Overridable Function GetColName(ByVal anCol As Integer) As String
            Return CStr(anCol)
        End Function

        Public Overridable ReadOnly Property Name() As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' All rows as DumpRow gives them, each ending in vbCr.
        ''' </summary>
        Public Overridable Function Dump(ByRef anRows As Integer, ByRef anCols As Integer) As String
            Dim strDump As String = String.Empty
            For nRow As Integer = 0 To RowCount - 1
                strDump &= DumpRow(nRow, anCols) & vbCr
            Next
            anRows = RowCount
            anCols = ColCount
            Return strDump
        End Function

        ''' <summary>
        ''' The depend names of one row, tab-separated ("" for an unset cell).
        ''' </summary>
        Public Function DumpRow(ByVal anRow As Integer, ByRef anCols As Integer) As String
            Dim strNames(ColCount - 1) As String
            For nCol As Integer = 0 To ColCount - 1
                Dim Depend As CProcessDepend = m_Depends(anRow, nCol)
                If Depend IsNot Nothing Then strNames(nCol) = Depend.Name
            Next
            anCols = ColCount
            Return String.Join(vbTab, strNames)
        End Function

    End Class

End Namespace
