' Describes a block type, binds block instances to their dependency data, and lists the parameters
' of an aspect. CTrovisBlockDesc.Open loads the block's parameter table and builds its aspect
' list: each aspect is a directory row in the joined tree that has at least one parameter row
' beneath it. Aspect names from that list feed CTrovisAspectDesc, which queries the tree again for
' that directory's parameters. CTrovisBlockData looks up a dependency table by block key in a
' hashtable that the caller supplies. Open must succeed before the tag and aspect members are
' used, and Select must succeed before GetTagData.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

#Region "CTrovisBlockDesc "
Public Class CTrovisBlockDesc
    Inherits CProcessBlockDesc

#Region "Support variables"
    ' Support variables
    Private m_Database As CTrovisDatabase = Nothing
    Private m_strBlockId As String = String.Empty
    Private m_strBlockName As String = String.Empty

    Private m_ParamTable As CTrovisParameterTable = Nothing
    ''' <summary>
    ''' A single descriptor is reused by both GetTagDesc overloads, and each call replaces its
    ''' ParamTable, so a descriptor returned earlier changes when another tag is requested.
    ''' </summary>
    Private m_TagDesc As CTrovisParamDesc = Nothing

    ''' <summary>
    ''' Holds the IDs of the directory rows found by Open; it stays Nothing until Open reaches one
    ''' of its assignments, so AspectCount fails before then.
    ''' </summary>
    Private m_Aspects As CDelimitList = Nothing
#End Region

#Region "Constructor"
    ' Constructor
    Protected Sub New()
    End Sub

    Public Sub New(ByVal aModelDatabase As CTrovisModelDatabase)
        ' Only the database is kept from the model database; Open reads every table through it.
        m_Database = aModelDatabase.Database
    End Sub
#End Region

#Region "Open"
    Public Overrides Sub Close()

    End Sub

    Public Overrides Function Open(ByVal astrBlockType As String) As Boolean
        Try
            m_ParamTable = New CTrovisParameterTable
            ' Any failure or exception makes Open return False; the exception is traced and not
            ' rethrown.
            If (Not m_ParamTable.Open(m_Database, astrBlockType)) Then Return False

            m_strBlockName = m_ParamTable.TableName
            m_strBlockId = String.Empty

            ' generics has NO aspects
            If (CTrovisModelDatabase.IsGeneric(astrBlockType)) Then
                ' Generic types get an empty list rather than Nothing, so AspectCount returns 0
                ' for them.
                m_Aspects = New CDelimitList
                Return True
            End If

            ' constructs a list of all aspects:
            ' they have "From Table" = _DIRECTORY
            '	        AND have at least one child
            '		            with "From Table" = _PARAMETER

            Dim verTable = New CTrovisVersionTable()
            Call verTable.Open(m_Database)

            Dim JoinedTree As New CTrovisJoinedTreeTable
            JoinedTree.Open(m_Database)

            Dim aCondition As CSelectCondition = New CSelectEqual("From Table", "_DIRECTORY")
            ' Both selections come from the same joined tree, so directories and parameters are
            ' matched within one snapshot.
            Dim aDirectories As CTrovisTreeTable = JoinedTree.Select(aCondition, String.Empty)

            aCondition = New CSelectEqual("From Table", "_PARAMETER")
            Dim aParameters As CTrovisTreeTable = JoinedTree.Select(aCondition, String.Empty)

            m_Aspects = New CDelimitList
            Dim n As Integer
            ' Example: with directories A and B, and one parameter whose Parent ID is A, Find
            ' succeeds only for A, so m_Aspects ends as {A}. Each directory costs one Find over
            ' all parameter rows.
            For n = 0 To aDirectories.RowCount - 1
                aCondition = New CSelectEqual("Parent ID", aDirectories.GetID(n))
                If aParameters.Find(aCondition) <> -1 Then
                    m_Aspects.Add(aDirectories.GetID(n))
                End If
            Next n

            Return True
        Catch exp As Exception
            CTraceLog.TraceErrorException(exp)
        End Try
        ' This line is reached only after an exception, because every normal path returns earlier.
        Return False
    End Function

#End Region

#Region "Main Grouping"
    Public Overrides ReadOnly Property TagCount() As Integer
        Get
            Return m_ParamTable.RowCount
        End Get
    End Property

    Public Overrides Function GetTagName(ByVal anIndex As Integer) As String
        Return m_ParamTable.GetID(anIndex)
    End Function

    Public Overrides Function GetTagDesc(ByVal anIndex As Integer) As CProcessTagDesc
        If (m_TagDesc Is Nothing) Then
            m_TagDesc = New CTrovisParamDesc
        End If
        ' Selecting one index yields a one-row table, so the descriptor always describes exactly
        ' one parameter.
        m_TagDesc.ParamTable = m_ParamTable.Select(New Integer() {anIndex})
        Return m_TagDesc
    End Function

    Public Overrides Function GetTagDesc(ByVal astrName As String) As CProcessTagDesc
        If (m_TagDesc Is Nothing) Then
            m_TagDesc = New CTrovisParamDesc
        End If
        ' The parameter name is matched against the ID column, searching from row 0.
        m_TagDesc.ParamTable = m_ParamTable.Select(New Integer() {m_ParamTable.Find("ID", astrName, 0)})
        Return m_TagDesc
    End Function

#End Region

#Region "Aspects"
    Public Overrides ReadOnly Property AspectCount() As Integer
        Get
            Return m_Aspects.Count
        End Get
    End Property

    Public Overrides Function GetAspectName(ByVal anIndex As Integer) As String
        Return m_Aspects.GetAt(anIndex)
    End Function

    Public Overrides Function GetAspectDesc(ByVal anIndex As Integer) As CProcessAspectDesc
        ' A new descriptor is built on each call, and it reopens and queries the joined tree every
        ' time.
        Return New CTrovisAspectDesc(m_Database, GetAspectName(anIndex))
    End Function

#End Region

#Region "Events"
    Public Overrides ReadOnly Property EventCount() As Integer
        Get
            ' Blocks of this kind expose no events, so the event getters below return empty
            ' values.
            Return 0
        End Get
    End Property

    Public Overrides Function GetEventName(ByVal index As Integer) As String
        Return String.Empty
    End Function

    Public Overrides Function GetEventDesc(ByVal index As Integer) As CProcessAspectDesc
        Return Nothing
    End Function
#End Region
End Class
#End Region

#Region "CTrovisBlockData"
Public Class CTrovisBlockData
    Inherits CProcessBlockData

#Region "Support variables"
    ' Support variables
    Private m_DependTables As Hashtable = Nothing
    Private m_strBlockName As String = String.Empty
    Private m_ParamData As CTrovisParamData = Nothing
#End Region

#Region "Constructor"
    ' Constructor
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The hashtable is kept by reference, so later changes by its owner are seen by Select.
    ''' </summary>
    Public Sub New(ByVal aDependTables As Hashtable)
        m_DependTables = aDependTables
    End Sub
#End Region

#Region "Data Access"
    Public Overrides Function [Select](ByVal aBlockKey As CProcessKey) As Boolean
        If (m_DependTables Is Nothing) Then Return False

        Dim aDependTable As CTrovisDependTable = Nothing
        Try
            ' A missing key gives Nothing and therefore False; a value of another type throws
            ' InvalidCastException, which is traced and also yields False.
            aDependTable = CType(m_DependTables(aBlockKey.Key), CTrovisDependTable)

            If (aDependTable Is Nothing) Then Return False
            If (m_ParamData Is Nothing) Then
                m_ParamData = New CTrovisParamData
            End If

            ' One param data object is reused, and each successful Select rebinds it to the new
            ' block's dependency table.
            m_ParamData.SetDependTable(aDependTable)

            ' copy the block name into the data object
            m_strBlockName = aBlockKey.Name
            Return True

        Catch exp As Exception
            CTraceLog.TraceErrorException(exp)
        End Try

        Return False
    End Function

    Public Overrides ReadOnly Property Text() As String
        Get
            Return m_strBlockName
        End Get
    End Property

    Public Overrides Function GetTagData(ByVal astrParamName As String, ByVal astrblockRef As String) As CProcessTagData
        ' The same object is returned on every call, positioned on the requested parameter, so
        ' callers must read it before asking for another tag.
        m_ParamData.Select(astrParamName)
        Return m_ParamData
    End Function
#End Region
End Class
#End Region

#Region "CTrovisAspectDesc"
Public Class CTrovisAspectDesc
    Inherits CProcessAspectDesc

#Region "Support variables"
    Private m_strName As String = String.Empty
    Private m_Params As CTrovisTreeTable = Nothing
#End Region

#Region "Constructor"
    ''' <summary>
    ''' All of the querying happens here, so the other members only read m_Params.
    ''' </summary>
    Public Sub New(ByVal aDatabase As CTrovisDatabase, ByVal astrName As String)
        m_strName = astrName

        Dim JoinedTree As New CTrovisJoinedTreeTable
        JoinedTree.Open(aDatabase)

        Dim aCondition As CSelectCondition = New CSelectEqual("From Table", "_PARAMETER")
        Dim aParameters As CTrovisTreeTable = JoinedTree.Select(aCondition, String.Empty)

        aCondition = New CSelectEqual("Parent ID", astrName)
        ' Rows are ordered by SortID, so tag indexes follow that order and not the tree's row
        ' order.
        m_Params = aParameters.Select(aCondition, "SortID")

    End Sub
#End Region

#Region "Aspect Name"
    Public Overrides ReadOnly Property AspectName() As String
        Get
            Return m_strName
        End Get
    End Property

#End Region

#Region "Tag Description"
    Public Overrides ReadOnly Property TagCount() As Integer
        Get
            Return m_Params.RowCount
        End Get
    End Property

    Public Overrides Function GetTagName(ByVal anIndex As Integer) As String
        Return m_Params.GetItemID(anIndex)
    End Function

#End Region
End Class
#End Region
