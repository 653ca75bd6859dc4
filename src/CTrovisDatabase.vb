' Wraps an XML file loaded into a CTurboDataSet as a database. The constructors only record the
' file name, an optional version descriptor and the event log. Open reads the XML and, when a
' version descriptor was given, requires exactly one matching row in the version table. Save
' writes the data set back to the same file, and Close drops the data set and table cache. Table
' lookups and additions go by name through the data set, so most members need a successful Open
' first.
Option Explicit On 

Imports IXRIRIO.TurboDataSet
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase
Imports System.IO

Public Class CTrovisDatabase
    Inherits ICS.Libraries.VirtDatabase.CDatabase
    ''' <summary>
    ''' Nothing until Open reads the file; IsOpen reports exactly this.
    ''' </summary>
    Private m_DataSet As CTurboDataSet = Nothing
    Private m_strFilename As String = String.Empty
    Private m_VersionDesc As CVersionDesc = Nothing
    Private m_VersionTable As CTrovisVersionTable = Nothing
    Private m_TableCache As ArrayList = Nothing
    Private m_BlockTable As CTurboDataTable = Nothing
    Protected m_EventLog As IEventLog = Nothing

    Protected Sub New()
    End Sub
    Public Sub New(ByVal astrFileName As String, ByVal aEventLog As IEventLog)
        MyBase.New()
        m_strFilename = astrFileName
        m_EventLog = aEventLog
    End Sub

    Public Sub New(ByVal astrFileName As String, ByVal aVersionDesc As CVersionDesc, ByVal aEventLog As IEventLog)
        MyBase.New()
        m_strFilename = astrFileName
        m_VersionDesc = aVersionDesc
        m_EventLog = aEventLog
    End Sub

    'derive the folder and extension from the first database
    Public Sub New(ByVal aDatabase As CTrovisDatabase, ByVal astrFileName As String)
        ' With a first database at "<folder>\model.xml" and name "lang", the result is
        ' "<folder>\lang.xml"; a name that already has an extension keeps it unchanged.
        Dim strFolder As String = Directory.GetParent(aDatabase.m_strFilename).FullName
        Dim strExtension As String = String.Empty
        If Path.GetExtension(astrFileName) = String.Empty Then
            ' No Extension present
            strExtension = Path.GetExtension(aDatabase.m_strFilename)
        End If
        m_strFilename = String.Format("{0}\{1}{2}", strFolder, astrFileName, strExtension)
        ' No version descriptor is copied, so Open on this database skips the version check.
        m_EventLog = aDatabase.m_EventLog
    End Sub

    Private Function OpenDataSet(ByVal aDataSet As CTurboDataSet, ByVal astrFilename As String) As Boolean
        Try
            ' Any read error is traced and reported as False instead of propagating.
            aDataSet.readXml(astrFilename)
            Return True
        Catch e As System.Exception
            CTraceLog.TraceErrorException(e)
        End Try

        Return False
    End Function

    Public Shared Function GetDatabaseNameFromFileName(ByVal astrFilename As String) As String
        Return Path.GetFileNameWithoutExtension(astrFilename)
    End Function

    Public Function CreateMainBlock(ByVal aMainBlockDesc As CMainBlockDesc) As Boolean
        ' Same early check as CMainParameterTable.Create, so the main block is never built twice.
        If ContainsTable(CMainParameterTable.MAINPARAMTABLE) Then Return True
        Dim aMainParameterTable As New CMainParameterTable()
        Return aMainParameterTable.Create(Me, aMainBlockDesc)
    End Function

    Public Sub Save()
        ' Writing is skipped when no file has been read, and the file read by Open is overwritten.
        If m_DataSet Is Nothing Then
            Return
        End If

        m_DataSet.saveXml(m_strFilename)
    End Sub

    Public Function GetDatabaseFromThisLocation(ByVal astrFilename As String) As CTrovisDatabase
        ' Uses the same folder and extension rule as the database-deriving constructor, but also
        ' opens the result; Nothing is returned when reading fails.
        Dim strFolder As String = Directory.GetParent(m_strFilename).FullName
        Dim strExtension As String = String.Empty
        If Path.GetExtension(astrFilename) = String.Empty Then
            ' No Extension present
            strExtension = Path.GetExtension(m_strFilename)
        End If
        Dim strFullFilename As String = strFolder & "\" & astrFilename & strExtension
        Dim aDatabase As New CTrovisDatabase(strFullFilename, m_EventLog)
        If aDatabase.Open Then Return aDatabase
        Return Nothing
    End Function

    Public ReadOnly Property VersionDesc() As CVersionDesc
        Get
            Return m_VersionDesc
        End Get
    End Property

    Public ReadOnly Property GetThisVersionTable() As CTrovisVersionTable
        Get
            Return m_VersionTable
        End Get
    End Property

    Public ReadOnly Property EventLog() As IEventLog
        Get
            Return m_EventLog
        End Get
    End Property
    'requires: Block is open and TableName is a member of the FilterTable;
    'returns: a Trovis table of the name astrTableName in the Block, Nothing if not found
    '         sets the associated database of the table
    Public Overloads Overridable Function GetTrovisTable(ByVal astrTableName As String) As CTrovisTable
        ' Open's result is not checked here; the table is returned either way.
        Dim aTrovisTable As CTrovisTable = New CTrovisTable()
        aTrovisTable.Open(Me, astrTableName)
        Return aTrovisTable
    End Function

    Public Overrides Sub Close()
        ' Afterwards IsOpen is False and the data-set based members need a new Open.
        m_DataSet = Nothing
        m_TableCache = Nothing
    End Sub

    Public Overrides Function Open() As Boolean
        If m_strFilename = String.Empty Then
            Return False
        End If

        If m_DataSet Is Nothing Then
            ' A data set left from an earlier Open is reused for the next read.
            m_DataSet = New CTurboDataSet
        End If

        If Not OpenDataSet(m_DataSet, m_strFilename) Then
            ' Dropping the data set on failure keeps IsOpen False.
            m_DataSet = Nothing
            Return False
        End If
        ' Without a version descriptor a readable file is enough.
        If m_VersionDesc Is Nothing Then Return True
        m_VersionTable = New CTrovisVersionTable()
        If Not m_VersionTable.Open(Me) Then Return False
        ' SelectVersion narrows to the rows matching the descriptor; zero or several rows make
        ' Open fail, though the data set stays loaded and IsOpen stays True.
        m_VersionTable = m_VersionTable.SelectVersion(m_VersionDesc)
        If m_VersionTable Is Nothing OrElse m_VersionTable.RowCount <> 1 Then
            Return False
        End If

        Return True
    End Function

    Public Overrides ReadOnly Property IsOpen() As Boolean
        Get
            Return Not m_DataSet Is Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Needs an open database, since it reads straight from the data set.
            Return m_DataSet.name
        End Get
    End Property

    Public Overrides ReadOnly Property Version() As String
        Get
            If m_VersionDesc Is Nothing Then
                ' Databases built without a version descriptor report "?.?".
                Return "?.?"
            End If
            Return m_VersionDesc.Version
        End Get
    End Property

    Public Overrides Function ContainsTable(ByVal astrTableName As String) As Boolean
        Return Not m_DataSet.getTable(astrTableName) Is Nothing
    End Function

    Public Overrides Function AddTable(ByVal aTable As CDatabaseTable, ByVal abIsCached As Boolean) As Boolean
        ' Only tables backed by a CTurboDataTable can be stored in the data set.
        If Not TypeOf aTable.Descriptor Is CTurboDataTable Then
            Return False
        End If

        Dim aTurboDataTable As CTurboDataTable = aTable.Descriptor
        If aTurboDataTable Is Nothing Then
            Return False
        End If

        If ContainsTable(aTable.TableName) Then
            ' An existing table of the same name is never replaced; the caller's cache flag is
            ' returned as the result instead.
            Return abIsCached
        End If

        Try
            m_DataSet.addTable(aTurboDataTable, aTable.TableName)
            Return True
        Catch e As System.Exception
            ' A failed add is traced, and the function then ends without an explicit return,
            ' giving False.
            CTraceLog.TraceErrorException(e)
        End Try
    End Function

    Public Overrides Function GetTableDescriptor(ByVal astrTableName As String) As Object
        Return m_DataSet.getTable(astrTableName)
    End Function
End Class
