Imports ICS.Libraries.ProcessModel

''' <summary>
''' Cache of parsed dependences, shared by one or more parsers: depends by their key (for
''' example "&amp;T12", "=F(a,b)", "$Key") and parsed tables by table name. A getter gives
''' Nothing for a missing key or for an entry of another type.
''' </summary>
Public Class CParserCollection

    Private m_Depends As New Hashtable
    Private m_Tables As New Hashtable

    Public Sub New()
    End Sub

    Public Function GetDepend(ByVal astrKey As String) As CProcessDepend
        Return TryCast(m_Depends(astrKey), CProcessDepend)
    End Function

    ''' <summary>
    ''' The entry if it is a range or a range limit dependence.
    ''' </summary>
    Public Function GetParamRangeDepend(ByVal astrKey As String) As CProcessDepend
        Dim aDepend As Object = m_Depends(astrKey)
        If (TypeOf aDepend Is CParamRangeDepend) OrElse (TypeOf aDepend Is CParamRangeLimDepend) Then
            Return DirectCast(aDepend, CProcessDepend)
        End If
        Return Nothing
    End Function

    Public Function GetLangDepend(ByVal astrKey As String) As CLangDepend
        Return TryCast(m_Depends(astrKey), CLangDepend)
    End Function

    Public Function GetFunctionDepend(ByVal astrKey As String) As CFunctionDepend
        Return TryCast(m_Depends(astrKey), CFunctionDepend)
    End Function

    Public Function GetStructDepend(ByVal astrKey As String) As CStructDepend
        Return TryCast(m_Depends(astrKey), CStructDepend)
    End Function

    ''' <summary>
    ''' The entry if it is a view property dependence (IViewPropertyDepend).
    ''' </summary>
    Public Function GetViewPropertyDepend(ByVal astrKey As String) As CProcessDepend
        Dim aDepend As Object = m_Depends(astrKey)
        If (TypeOf aDepend Is IViewPropertyDepend) Then Return TryCast(aDepend, CProcessDepend)
        Return Nothing
    End Function

    Public Function GetDependTable(ByVal astrTableName As String) As CProcessDependTable
        Return TryCast(m_Tables(astrTableName), CProcessDependTable)
    End Function

    ''' <summary>
    ''' Stores the depend under the key, replacing an earlier entry.
    ''' </summary>
    Public Sub AddDepend(ByVal astrKey As String, ByVal aDepend As CProcessDepend)
        m_Depends(astrKey) = aDepend
    End Sub

    ''' <summary>
    ''' Stores the table under its name, replacing an earlier entry.
    ''' </summary>
    Public Sub AddDepend(ByVal astrTableName As String, ByVal aTable As CProcessDependTable)
        m_Tables(astrTableName) = aTable
    End Sub

    Public Sub RemoveTable(ByVal astrTableName As String)
        m_Tables.Remove(astrTableName)
    End Sub

    ''' <summary>
    ''' The live table of parsed tables (name to CTrovisDependTable), so tables parsed later are
    ''' seen by its holders.
    ''' </summary>
    Public ReadOnly Property DependenceTables() As Hashtable
        Get
            Return m_Tables
        End Get
    End Property
End Class
