' Joins a model language table and an optional application language table into one dictionary with
' a single position range. Positions below the model table's RowCount are model rows, and the rest
' are application rows shifted by that count. Open takes a CDictionaryDesc, opens the model table
' from table id 0 and the application table from id 1 when that id exists. The language id "IVL"
' creates the tables without opening them. Key lookups try the model table first and fall back to
' the application table.
Option Explicit On 

Imports ICS.Libraries.Core
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.EventLog

Public Class CTrovisDictionary
    Inherits CLanguageTable

    Private m_ModelLangTable As CTrovisLanguageTable = Nothing
    Private m_AppLangTable As CTrovisLanguageTable = Nothing
    Protected m_EventLog As IEventLog = Nothing

    Protected Overrides Function FindKey(ByVal astrKey As String) As Integer
        ' The model table must exist, so Open has to run before any lookup.
        Dim nPos As Integer = m_ModelLangTable.FindKey(astrKey)
        If nPos <> -1 Then
            Return nPos
        End If
        If m_AppLangTable Is Nothing Then
            Return nPos
        End If
        nPos = m_AppLangTable.FindKey(astrKey)
        If nPos <> -1 Then
            ' With 10 model rows, a key at application row 2 gives position 12, which GetItem and
            ' GetKey map back.
            Return nPos + m_ModelLangTable.RowCount
        Else
            Return -1
        End If
    End Function

    Protected Overrides Function GetItem(ByVal anPos As Integer) As String
        If anPos < 0 OrElse anPos >= Count Then
            Return String.Empty
        End If
        ' Same split as FindKey: positions past the model rows are shifted back into the
        ' application table.
        If anPos < m_ModelLangTable.RowCount Then
            Return m_ModelLangTable.GetName(anPos)
        Else
            Return m_AppLangTable.GetName(anPos - m_ModelLangTable.RowCount)
        End If
    End Function

    Protected Overrides Function GetKey(ByVal anPos As Integer) As String
        If anPos < 0 OrElse anPos >= Count Then
            Return String.Empty
        End If
        If anPos < m_ModelLangTable.RowCount Then
            Return m_ModelLangTable.GetKey(anPos)
        Else
            Return m_AppLangTable.GetKey(anPos - m_ModelLangTable.RowCount)
        End If
    End Function

    Protected Overrides ReadOnly Property Count() As Integer
        Get
            Dim nCount As Integer = 0

            ' Either table may be missing, so it counts as zero rows.
            If Not m_ModelLangTable Is Nothing Then
                nCount = m_ModelLangTable.RowCount
            End If

            If Not m_AppLangTable Is Nothing Then
                nCount = nCount + m_AppLangTable.RowCount
            End If

            Return nCount
        End Get
    End Property

    Public Overrides Function Open(ByVal aLangDesc As CLanguageDesc) As Boolean
        'Open a dictionary.
        Dim aDictDesc As CDictionaryDesc = aLangDesc

        'open Model Dictionary
        If m_ModelLangTable Is Nothing Then
            m_ModelLangTable = New CTrovisLanguageTable()
        End If

        ' The descriptor's Database must be set before Open, since its event log is read below.
        Dim aDatabase As CTrovisDatabase = aDictDesc.Database
        Dim strTableId As String = aDictDesc.GetTableId(0)
        Dim strLanguageId As String = aDictDesc.LanguageId
        Dim bOkModelLang As Boolean = True
        ' For "IVL" the table is created but not opened, and the step counts as successful.
        If strLanguageId <> "IVL" Then
            bOkModelLang = m_ModelLangTable.Open(aDatabase, strTableId, strLanguageId)
        End If
        m_EventLog = aDatabase.EventLog

        'App Dictionary is optional
        strTableId = aLangDesc.GetTableId(1)
        ' An empty id, as from a single-file CDictionaryDesc, drops any earlier application table.
        If strTableId = String.Empty Then
            m_AppLangTable = Nothing
            Return bOkModelLang
        End If
        If m_AppLangTable Is Nothing Then
            m_AppLangTable = New CTrovisLanguageTable()
        End If
        Dim bOkAppLang As Boolean = True
        If strLanguageId <> "IVL" Then
            bOkAppLang = m_AppLangTable.Open(aDatabase, strTableId, strLanguageId)
        End If
        ' Both tables have already been opened, so a failure in either makes Open report False.
        Return bOkModelLang And bOkAppLang
    End Function

    Public Overrides ReadOnly Property LanguageId() As String
        Get
            If m_ModelLangTable Is Nothing Then
                Return String.Empty
            End If
            Return m_ModelLangTable.LanguageID
        End Get
    End Property

    Public Overrides Function GetText(ByVal astrKey As String) As String
        Return m_ModelLangTable.GetRefName(astrKey)
    End Function

    Public Overrides Function GetText(ByVal astrSource As String, ByVal astrKey As String) As String
        ' "_LANGUAGE" reads the model table and "_STRING" the application table; any other source,
        ' or "_STRING" without an application table, goes to InvalidKey.
        If astrSource = "_LANGUAGE" Then Return m_ModelLangTable.GetRefName(astrKey)
        If astrSource = "_STRING" AndAlso (Not m_AppLangTable Is Nothing) Then
            Return m_AppLangTable.GetRefName(astrKey)
        End If
        Return CTrovisLanguageTable.InvalidKey(m_EventLog, astrKey)
    End Function


    Public Overrides Function GetTextFromFirst(ByVal astrKey As String) As String
        ' Reads the ID and Name columns of the model table directly; only on a miss does the
        ' application table answer.
        Dim nRowIndex As Integer = m_ModelLangTable.Find("ID", astrKey, 0)
        If nRowIndex <> -1 Then
            Return m_ModelLangTable.GetItemString(nRowIndex, "Name")
        End If
        If m_AppLangTable Is Nothing Then
            Return CTrovisLanguageTable.InvalidKey(m_EventLog, astrKey)
        Else
            Return m_AppLangTable.GetRefName(astrKey)
        End If
    End Function

End Class
