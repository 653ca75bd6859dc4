' A small stand-in for the outside library ICS.Libraries.Core: only the members this project uses.

Namespace ICS.Libraries.Core

    ''' <summary>
    ''' An immutable three-valued state: Null, True or False.
    ''' </summary>
    Public Class CTriState
        Public Shared ReadOnly NULL As New CTriState()
        Public Shared ReadOnly [FALSE] As New CTriState(False)

        Private ReadOnly m_bIsNull As Boolean
        Private ReadOnly m_bValue As Boolean

        ''' <summary>
        ''' A Null state.
        ''' </summary>
        Public Sub New()
            m_bIsNull = True
        End Sub

        Public Sub New(ByVal abValue As Boolean)
            m_bIsNull = False
            m_bValue = abValue
        End Sub

        Public ReadOnly Property IsNull() As Boolean
            Get
                Return m_bIsNull
            End Get
        End Property

        Public ReadOnly Property IsTrue() As Boolean
            Get
                Return Not m_bIsNull AndAlso m_bValue
            End Get
        End Property

        Public ReadOnly Property IsFalse() As Boolean
            Get
                Return Not m_bIsNull AndAlso Not m_bValue
            End Get
        End Property

        ''' <summary>
        ''' True only when the state is not Null and equals abValue.
        ''' </summary>
        Public Overloads Function Equals(ByVal abValue As Boolean) As Boolean
            Return Not m_bIsNull AndAlso m_bValue = abValue
        End Function
    End Class

    ''' <summary>
    ''' The bits 0 to 63 of a Long; bit n of an access mask grants user level n.
    ''' </summary>
    Public Class CBitmask
        Private m_nMask As Long = 0

        ''' <summary>
        ''' A bit outside 0 to 63 is ignored.
        ''' </summary>
        Public Sub [Set](ByVal anBit As Integer, ByVal abValue As Boolean)
            If anBit < 0 OrElse anBit > 63 Then Return
            If abValue Then
                m_nMask = m_nMask Or (1L << anBit)
            Else
                m_nMask = m_nMask And Not (1L << anBit)
            End If
        End Sub

        ''' <summary>
        ''' False for a bit outside 0 to 63.
        ''' </summary>
        Public Function IsSet(ByVal anBit As Integer) As Boolean
            If anBit < 0 OrElse anBit > 63 Then Return False
            Return (m_nMask And (1L << anBit)) <> 0
        End Function

        Public Sub Clear()
            m_nMask = 0
        End Sub

        ''' <summary>
        ''' Reads a trimmed integer, decimal or hexadecimal with a "0x" or "&amp;H" prefix (for
        ''' example "6", "0x6" or "&amp;H6" set bits 1 and 2). Invalid text gives an empty mask.
        ''' </summary>
        Public Shared Function Parse(ByVal astrMask As String) As CBitmask
            Dim aMask As New CBitmask()
            Dim strMask As String = Trim(astrMask)
            Dim nMask As Long = 0
            Dim bValid As Boolean
            If strMask.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse strMask.StartsWith("&H", StringComparison.OrdinalIgnoreCase) Then
                bValid = Long.TryParse(strMask.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, nMask)
            Else
                bValid = Long.TryParse(strMask, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, nMask)
            End If
            If bValid Then aMask.m_nMask = nMask
            Return aMask
        End Function
    End Class

    ''' <summary>
    ''' An object that can be in a null state: Construct leaves it, Destruct returns to it.
    ''' </summary>
    Public Interface INullableType
        ReadOnly Property IsNull() As Boolean
        Function Construct() As Boolean
        Sub Destruct()
    End Interface

    ''' <summary>
    ''' An ordered list of strings.
    ''' </summary>
    Public Class CDelimitList
        Private m_Items As New ArrayList()

        Public Sub Add(ByVal astrItem As String)
            m_Items.Add(astrItem)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        ''' <summary>
        ''' "" for an index out of range.
        ''' </summary>
        Public Function GetAt(ByVal anIndex As Integer) As String
            If anIndex < 0 OrElse anIndex >= m_Items.Count Then Return String.Empty
            Return CStr(m_Items(anIndex))
        End Function
    End Class

    ''' <summary>
    ''' Compares Integer arrays element by element; a shorter prefix and Nothing sort first, and
    ''' only equal arrays compare as 0 (for example {1, 2} &lt; {1, 2, 0} &lt; {1, 3}).
    ''' </summary>
    Public Class CArrayComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim nX() As Integer = DirectCast(x, Integer())
            Dim nY() As Integer = DirectCast(y, Integer())
            If nX Is nY Then Return 0
            If nX Is Nothing Then Return -1
            If nY Is Nothing Then Return 1
            Dim n As Integer
            For n = 0 To Math.Min(nX.Length, nY.Length) - 1
                If nX(n) <> nY(n) Then Return nX(n).CompareTo(nY(n))
            Next
            Return nX.Length.CompareTo(nY.Length)
        End Function

        ''' <summary>
        ''' True for the same length and elements, or when both are Nothing.
        ''' </summary>
        Public Shared Function IsEqual(ByVal a() As Integer, ByVal b() As Integer) As Boolean
            Return New CArrayComparer().Compare(a, b) = 0
        End Function
    End Class

    ''' <summary>
    ''' Describes the language tables of a dictionary; a language table opens from it.
    ''' </summary>
    Public MustInherit Class CLanguageDesc
        Public Sub New()
        End Sub

        Public MustOverride Function Open(ByVal astrLanguageId As String) As Boolean
        Public MustOverride Sub Close()
        Public MustOverride ReadOnly Property DefaultLanguageId() As String
        Public MustOverride ReadOnly Property LanguageId() As String
        Public MustOverride ReadOnly Property TableCount() As Integer
        Public MustOverride Function GetTableId(ByVal anIndex As Integer) As String
        Public MustOverride Function GetTableName(ByVal anIndex As Integer) As String
    End Class

    ''' <summary>
    ''' A table of language texts by key.
    ''' </summary>
    Public MustInherit Class CLanguageTable
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The position of the key, or -1.
        ''' </summary>
        Protected MustOverride Function FindKey(ByVal astrKey As String) As Integer
        Protected MustOverride Function GetItem(ByVal anPos As Integer) As String
        Protected MustOverride Function GetKey(ByVal anPos As Integer) As String
        Protected MustOverride ReadOnly Property Count() As Integer

        Public MustOverride Function Open(ByVal aLangDesc As CLanguageDesc) As Boolean
        Public MustOverride ReadOnly Property LanguageId() As String
        Public MustOverride Function GetText(ByVal astrKey As String) As String
        Public MustOverride Function GetText(ByVal astrSource As String, ByVal astrKey As String) As String
        Public MustOverride Function GetTextFromFirst(ByVal astrKey As String) As String
    End Class

    ''' <summary>
    ''' An access class (a CBitmask text) that grants user levels. Made with New() it is not
    ''' access controlled and grants nothing.
    ''' </summary>
    Public Class CAccessProperty
        Private m_strAccessClass As String = String.Empty
        Private m_bEmptyGranted As Boolean = False
        Private m_bIsAccessControled As Boolean = False

        Public Sub New()
        End Sub

        ''' <summary>
        ''' abEmptyGranted is the decision for an empty access class.
        ''' </summary>
        Public Sub New(ByVal astrAccessClass As String, ByVal abEmptyGranted As Boolean)
            m_strAccessClass = astrAccessClass
            m_bEmptyGranted = abEmptyGranted
            m_bIsAccessControled = True
        End Sub

        ''' <summary>
        ''' True when made with an access class, even an empty one.
        ''' </summary>
        Public ReadOnly Property IsAccessControled() As Boolean
            Get
                Return m_bIsAccessControled
            End Get
        End Property

        ''' <summary>
        ''' An empty (or blank) access class gives the empty decision; otherwise bit anUserLevel of
        ''' the parsed mask decides, so text that does not parse grants nothing.
        ''' </summary>
        Public Function IsGranted(ByVal anUserLevel As Integer) As Boolean
            If Trim(m_strAccessClass) = String.Empty Then Return m_bEmptyGranted
            Return CBitmask.Parse(m_strAccessClass).IsSet(anUserLevel)
        End Function
    End Class

End Namespace
