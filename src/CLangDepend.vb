Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

''' <summary>
''' A text of the language table ("$Key"). The text is read on every evaluation, so it follows
''' the language the table currently holds.
''' </summary>
Public Class CLangDepend
    Inherits CDependFuncArg

    Private m_LanguageTable As CLanguageTable = Nothing
    Private m_strKey As String = String.Empty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Takes the key from astrKey ("$ Title" gives "Title") and keeps it with the table. False
    ''' for an empty key or one the table does not know (its text reads "?" plus the key).
    ''' </summary>
    Public Function Parse(ByVal astrKey As String, ByVal aLanguageTable As CLanguageTable) As Boolean
        Dim strKey As String = String.Empty
        CTrovisLanguageTable.IsTextRef(astrKey, strKey)
        If (strKey = String.Empty) Then Return False
        If (aLanguageTable.GetText(strKey) = "?" & strKey) Then Return False
        m_LanguageTable = aLanguageTable
        m_strKey = strKey
        Return True
    End Function

    Protected Overrides Function GetValue() As CProcessValue
        Return New CProcessValue(m_LanguageTable.GetText(m_strKey), TypeCode.String)
    End Function
End Class
