Option Strict On
Option Explicit On 

Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.EventLog

#Region "blocktable"
'*----------------------------------------------------------------------------------------------
'* scope: DTM.Model.DataModel.Trovis public class CTrovisBlockTable
'* type:  
'* task:  
'*  
'* date and reason of change
'* 06.07.03 creation
'* 
'*----------------------------------------------------------------------------------------------
Public Class CTrovisBlockTable
    Inherits CProcessBlockTable

#Region "constants"
    ' the normal block table has the content of the blocks, the main parameters,
    Public Const EVENTS As String = "_EVENTS"

    ' the dtm blocktable is inside the virtdatabase 
    ' is only to manage and store more complicated block information as possible from version data
    Private Const BLOCKTABLE As String = "_DTMBLOCKTABLE"
#End Region

#Region "fields"

    Private m_Database As CTrovisDatabase = Nothing

    ''' <summary>
    ''' This stays Nothing until [New] runs, and Open only reports whether it has run.
    ''' </summary>
    Private m_BlockTable As ICS.Libraries.VirtDatabase.CDatabaseTable = Nothing

#End Region '   fields

#Region "properties and methods"

    '-------------------------------------
    ' task:
    '-------------------------------------
    Protected Sub New()
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Sub New(ByVal aModelDatabase As CTrovisModelDatabase)
        MyBase.New()

        m_Database = aModelDatabase.Database
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Sub Close()
        ' currently there is no close neccessary
    End Sub

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function [New]() As Boolean
        Try
            ' This is an in-memory table with the block type in column 0 and the block name in
            ' column 1. GetBlockInfo reads the values by these positions.
            m_BlockTable = New CTrovisTable(BLOCKTABLE)
            m_BlockTable.AddCol("From Table")
            m_BlockTable.AddCol("Name")
            ' add the main parameter table per default the one with about
            ' specialization could be done from the version data
            m_BlockTable.AddRow(New String() {"_MAINPARAMTABLE", "_MAINPARAMTABLE"})

            Return True
        Catch exc As Exception
            ' Errors are logged and reported as False.
            CTraceLog.TraceErrorException(exc)
        End Try
        Return False
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function Open() As Boolean
        Return Not m_BlockTable Is Nothing
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function Save() As Boolean
        ' there is no save route for virtdatabase, this table only views properties and lies 
        ' ini the virtdatabase 
        Return True
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Function AddBlockInfo(ByVal aBlockKey As CProcessKey, _
                                           ByVal astrType As String) As Boolean
        Try
            ' it may be, that version is downloaded restored parameter created
            ' in the dtm model
            ' avoid that parameters are handled twice
            If m_BlockTable.Find("Name", aBlockKey.NameId, 0) = -1 Then
                m_BlockTable.AddRow(New String() {astrType, aBlockKey.NameId})
            End If

            Return True
        Catch exc As Exception
            CTraceLog.TraceErrorException(exc)
        End Try
        Return False
    End Function

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides ReadOnly Property BlockCount() As Integer
        Get
            Return m_BlockTable.RowCount
        End Get
    End Property

    '-------------------------------------
    ' task:
    '-------------------------------------
    Public Overrides Sub GetBlockInfo(ByVal anIndex As Integer, ByRef aBlockKey As CProcessKey, ByRef astrType As String)
        ' An index at or above BlockCount yields the empty key and an empty type.
        If anIndex < BlockCount Then
            aBlockKey = New CProcessKey(m_BlockTable.GetItemString(anIndex, 1))
            astrType = m_BlockTable.GetItemString(anIndex, 0)
        Else
            aBlockKey = CProcessKey.cEmptyKey
            astrType = String.Empty
        End If
    End Sub

#End Region '   properties and methods

End Class ' CTrovisBlockTable

#End Region ' blocktable

#Region "block"
#End Region ' block

#Region "blockdesc"
#End Region '   blockdesc

#Region "blockdata"
#End Region '   blockdata
