' Describes a dictionary as a list of table file names plus a current language id, from which
' CTrovisDictionary builds language table ids. The two-file constructor turns a Windows LCID into
' a three-letter ISO code for the default language and falls back to "deu" with a trace warning
' when the LCID is unknown. Open stores the language and Close clears it, so GetTableId should be
' called between them. Otherwise the id ends in a bare "_".
Option Explicit On 

Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog

Public Class CDictionaryDesc
    Inherits CLanguageDesc
    ''' <summary>
    ''' Fallback used both as the field default and when an LCID cannot be resolved.
    ''' </summary>
    Const DEFAULTLANGUAGE As String = "deu"

    Private m_strDefaulLanguageId As String = DEFAULTLANGUAGE
    Private m_strLanguageId As String = String.Empty
    Private m_Database As CTrovisDatabase = Nothing
    Private m_strTableFiles() As String = Nothing

    Public Sub New(ByVal astrDeviceFile As String, ByVal astrAppFile As String, ByVal anLCID As Int32)
        MyBase.New()
        m_strTableFiles = New String() {astrDeviceFile, astrAppFile}
        ' An LCID for which CultureInfo throws yields DEFAULTLANGUAGE rather than an exception.
        m_strDefaulLanguageId = LCIDToThreeLetterISO(anLCID)
    End Sub

    ''' <summary>
    ''' Gives TableCount 1, so GetTableId(1) returns empty, which makes CTrovisDictionary.Open drop
    ''' the application dictionary; the default language stays "deu".
    ''' </summary>
    Public Sub New(ByVal astrLangFile As String)
        m_strTableFiles = New String() {astrLangFile}
    End Sub

    Public Shared Function LCIDToThreeLetterISO(ByVal anLCID As Int32) As String
        Dim strThreeLetterISO As String
        Try
            Dim aCultureInfo As New System.Globalization.CultureInfo(anLCID)
            strThreeLetterISO = aCultureInfo.ThreeLetterISOLanguageName
        Catch ex As System.Exception
            Dim strText As String = String.Format("ThreeLetterISO for LCID {0} not found using '{1}' instead", anLCID, DEFAULTLANGUAGE)
            CTraceLog.TraceWarning(strText)
            strThreeLetterISO = DEFAULTLANGUAGE
        End Try
        Return strThreeLetterISO
    End Function

    Public Property Database() As CTrovisDatabase
        Get
            Return m_Database
        End Get
        Set(ByVal Value As CTrovisDatabase)
            m_Database = Value
        End Set
    End Property
    Public Overrides Sub Close()
        m_strLanguageId = String.Empty
    End Sub

    Public Overrides Function Open(ByVal astrLanguageId As String) As Boolean
        m_strLanguageId = astrLanguageId
        ' The id is stored even when empty, but an empty id reports failure.
        Return Not (astrLanguageId = String.Empty)
    End Function

    Public Overrides ReadOnly Property DefaultLanguageId() As String
        Get
            Return m_strDefaulLanguageId
        End Get
    End Property
    Public Overrides ReadOnly Property LanguageId() As String
        Get
            Return m_strLanguageId
        End Get
    End Property

    Public Overrides ReadOnly Property TableCount() As Integer
        Get
            Return m_strTableFiles.Length
        End Get
    End Property

    Public Overrides Function GetTableId(ByVal anIndex As Integer) As String
        ' Indices past the end yield empty, the signal callers use for an absent table.
        If anIndex >= m_strTableFiles.Length Then
            Return String.Empty
        End If
        ' For files {"dev", "app"} opened with "eng", index 0 gives "dev_eng" and index 1 gives
        ' "app_eng".
        Return m_strTableFiles(anIndex) & "_" & m_strLanguageId
    End Function

    Public Overrides Function GetTableName(ByVal anIndex As Integer) As String
        If anIndex >= m_strTableFiles.Length Then
            Return String.Empty
        End If
        ' Every table reports the same source name, the one CTrovisDictionary.GetText routes to
        ' the model table.
        Return "_LANGUAGE"
    End Function

End Class
