' A small stand-in for the outside libraries ICS.Libraries.Core (CVariantValue) and
' ICS.Libraries.ProcessModel (CProcessValue, CProcessRange): only what this project calls.
Imports System.Globalization
Imports ICS.Libraries.Core

Namespace ICS.Libraries.Core

    ''' <summary>
    ''' An immutable value with its TypeCode. A value that holds nothing (Nothing inside) is empty,
    ''' whatever its TypeCode. Conversions and texts use the invariant culture.
    ''' </summary>
    Public Class CVariantValue

        Public Enum eConvertValue
            cvOK
            cvFailed
        End Enum

        Private m_Value As Object = Nothing
        Private m_DataType As TypeCode = TypeCode.Empty

        ''' <summary>
        ''' Stores aValue converted to aDataType. Nothing, or a failed conversion, gives an empty
        ''' value of that type.
        ''' </summary>
        Protected Sub New(ByVal aValue As Object, ByVal aDataType As TypeCode)
            m_DataType = aDataType
            If Not ConvertValue(aValue, aDataType, m_Value) Then m_Value = Nothing
        End Sub

        Protected Sub New(ByVal aValue As CVariantValue, ByVal aDataType As TypeCode)
            Me.New(aValue.m_Value, aDataType)
        End Sub

        ''' <summary>
        ''' False for Nothing, for TypeCode.Empty and when the value does not convert. Object takes
        ''' any value as it is; String takes the invariant text of any value.
        ''' </summary>
        Private Shared Function ConvertValue(ByVal aValue As Object, ByVal aDataType As TypeCode, ByRef aResult As Object) As Boolean
            If aValue Is Nothing OrElse aDataType = TypeCode.Empty Then Return False
            If aDataType = TypeCode.Object OrElse Convert.GetTypeCode(aValue) = aDataType Then
                aResult = aValue
                Return True
            End If
            If aDataType = TypeCode.String Then
                aResult = FormatValue(aValue, Nothing)
                Return True
            End If
            Try
                aResult = Convert.ChangeType(aValue, aDataType, CultureInfo.InvariantCulture)
                Return True
            Catch ex As Exception
                ' FormatException, InvalidCastException or OverflowException: not convertible.
                Return False
            End Try
        End Function

        Private Shared Function FormatValue(ByVal aValue As Object, ByVal astrFormat As String) As String
            Dim Formattable As IFormattable = TryCast(aValue, IFormattable)
            If Formattable IsNot Nothing Then Return Formattable.ToString(astrFormat, CultureInfo.InvariantCulture)
            Return aValue.ToString()
        End Function

        Public ReadOnly Property DataType() As TypeCode
            Get
                Return m_DataType
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return m_Value Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' True when no usable value is held: empty, DBNull or an empty String.
        ''' </summary>
        Public ReadOnly Property IsNull() As Boolean
            Get
                If IsEmpty OrElse TypeOf m_Value Is DBNull Then Return True
                Return TypeOf m_Value Is String AndAlso CStr(m_Value).Length = 0
            End Get
        End Property

        Public ReadOnly Property IsString() As Boolean
            Get
                Return m_DataType = TypeCode.String
            End Get
        End Property

        ''' <summary>
        ''' cvFailed, with adValue left unchanged, when the value is empty or not numeric.
        ''' </summary>
        Public Function GetConvertValue(ByRef adValue As Double) As eConvertValue
            Dim Result As Object = Nothing
            If Not ConvertValue(m_Value, TypeCode.Double, Result) Then Return eConvertValue.cvFailed
            adValue = CDbl(Result)
            Return eConvertValue.cvOK
        End Function

        ''' <summary>
        ''' The three GetValue forms give False, leaving the argument unchanged, when the value is
        ''' empty or does not convert to the argument's type.
        ''' </summary>
        Public Function GetValue(ByRef aValue As Object) As Boolean
            If IsEmpty Then Return False
            aValue = m_Value
            Return True
        End Function

        Public Function GetValue(ByRef abValue As Boolean) As Boolean
            Dim Result As Object = Nothing
            If Not ConvertValue(m_Value, TypeCode.Boolean, Result) Then Return False
            abValue = CBool(Result)
            Return True
        End Function

        Public Function GetValue(ByRef astrValue As String) As Boolean
            Dim Result As Object = Nothing
            If Not ConvertValue(m_Value, TypeCode.String, Result) Then Return False
            astrValue = CStr(Result)
            Return True
        End Function

        ''' <summary>
        ''' "#NDEF#" for an empty value, else its invariant text (Double 250.0 gives "250").
        ''' </summary>
        Public Overrides Function ToString() As String
            If IsEmpty Then Return "#NDEF#"
            Return ToAnsiString()
        End Function

        ''' <summary>
        ''' The invariant text, "" for an empty value.
        ''' </summary>
        Public Function ToAnsiString() As String
            If IsEmpty Then Return String.Empty
            Return FormatValue(m_Value, Nothing)
        End Function

        ''' <summary>
        ''' Like ToString, but Double and Single values keep their full round-trip precision.
        ''' </summary>
        Public Function ToPrecisionString() As String
            If IsEmpty Then Return "#NDEF#"
            If m_DataType = TypeCode.Double OrElse m_DataType = TypeCode.Single Then Return FormatValue(m_Value, "R")
            Return FormatValue(m_Value, Nothing)
        End Function

        ''' <summary>
        ''' Equal means the same DataType and either both empty or equal held values.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim Other As CVariantValue = TryCast(obj, CVariantValue)
            If Other Is Nothing OrElse Other.m_DataType <> m_DataType Then Return False
            If IsEmpty OrElse Other.IsEmpty Then Return IsEmpty AndAlso Other.IsEmpty
            Return m_Value.Equals(Other.m_Value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            If IsEmpty Then Return m_DataType.GetHashCode()
            Return m_DataType.GetHashCode() Xor m_Value.GetHashCode()
        End Function

    End Class

End Namespace

Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' The value of a process tag or depend. "No value" is the one shared instance Empty.
    ''' </summary>
    Public Class CProcessValue
        Inherits CVariantValue

        Public Shared ReadOnly Empty As New CProcessValue(TypeCode.Empty)

        ''' <summary>
        ''' Takes the value with the TypeCode of its runtime type; Nothing gives an empty value.
        ''' </summary>
        Public Sub New(ByVal aValue As Object)
            MyBase.New(aValue, Convert.GetTypeCode(aValue))
        End Sub

        Public Sub New(ByVal aValue As CVariantValue)
            MyBase.New(aValue, aValue.DataType)
        End Sub

        ''' <summary>
        ''' An empty value of the given type; a new instance, not Empty.
        ''' </summary>
        Public Sub New(ByVal aDataType As TypeCode)
            MyBase.New(CObj(Nothing), aDataType)
        End Sub

        ''' <summary>
        ''' aValue converted to aDataType (invariant culture); a failed conversion gives an empty
        ''' value of that type.
        ''' </summary>
        Public Sub New(ByVal aValue As Object, ByVal aDataType As TypeCode)
            MyBase.New(aValue, aDataType)
        End Sub

        Public Sub New(ByVal aValue As CVariantValue, ByVal aDataType As TypeCode)
            MyBase.New(aValue, aDataType)
        End Sub

        ''' <summary>
        ''' A copy; Empty stays the shared Empty.
        ''' </summary>
        Public Function Clone() As CProcessValue
            If Me Is Empty Then Return Empty
            Return New CProcessValue(Me)
        End Function

    End Class

    ''' <summary>
    ''' A range of values of one TypeCode: comma-separated items, each "v" or "min..max". For
    ''' String ranges every bound is one character (",,," holds a literal comma item), and a value
    ''' lies in the range when each of its characters does.
    ''' </summary>
    Public Class CProcessRange

        Private m_DataType As TypeCode = TypeCode.Empty
        Private m_Mins As New ArrayList()
        Private m_Maxs As New ArrayList()

        ''' <summary>
        ''' An empty range, which accepts every value.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Shared Function Parse(ByVal astrRange As String, ByVal aDataType As TypeCode) As CProcessRange
            Return Parse(astrRange, "..", aDataType)
        End Function

        ''' <summary>
        ''' Never Nothing: empty, "#NDEF#" or unparsable text gives an empty range.
        ''' </summary>
        Public Shared Function Parse(ByVal astrRange As String, ByVal astrDelimiter As String, ByVal aDataType As TypeCode) As CProcessRange
            Dim Range As CProcessRange = Nothing
            If astrRange <> "#NDEF#" Then Range = TryParse(astrRange, astrDelimiter, aDataType)
            If Range Is Nothing Then Return New CProcessRange()
            Return Range
        End Function

        ''' <summary>
        ''' Nothing when the text is not a literal range of that type ("&amp;P1..&amp;P2", "1..x"
        ''' for Int32); empty text gives an empty range.
        ''' </summary>
        Public Shared Function TryParse(ByVal astrRange As String, ByVal aDataType As TypeCode) As CProcessRange
            Return TryParse(astrRange, "..", aDataType)
        End Function

        Private Shared Function TryParse(ByVal astrRange As String, ByVal astrDelimiter As String, ByVal aDataType As TypeCode) As CProcessRange
            Dim Range As New CProcessRange()
            Range.m_DataType = aDataType
            If astrRange.Trim().Length = 0 Then Return Range
            Dim bParsed As Boolean
            If aDataType = TypeCode.String Then
                bParsed = Range.ParseChars(astrRange, astrDelimiter)
            Else
                bParsed = Range.ParseItems(astrRange, astrDelimiter)
            End If
            If Not bParsed Then Return Nothing
            Return Range
        End Function

        ''' <summary>
        ''' Reads "c" or "c..d" items of single characters, separated by commas.
        ''' </summary>
        Private Function ParseChars(ByVal astrRange As String, ByVal astrDelimiter As String) As Boolean
            Dim nPos As Integer = 0
            Do While nPos < astrRange.Length
                Dim strMin As String = astrRange.Substring(nPos, 1)
                Dim strMax As String = strMin
                nPos += 1
                If String.CompareOrdinal(astrRange, nPos, astrDelimiter, 0, astrDelimiter.Length) = 0 AndAlso _
                        nPos + astrDelimiter.Length < astrRange.Length Then
                    strMax = astrRange.Substring(nPos + astrDelimiter.Length, 1)
                    nPos += astrDelimiter.Length + 1
                End If
                m_Mins.Add(New CProcessValue(strMin, TypeCode.String))
                m_Maxs.Add(New CProcessValue(strMax, TypeCode.String))
                If nPos < astrRange.Length Then
                    If astrRange.Chars(nPos) <> ","c Then Return False
                    nPos += 1
                End If
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Reads comma-separated "v" or "min..max" items whose bounds convert to the range's type.
        ''' </summary>
        Private Function ParseItems(ByVal astrRange As String, ByVal astrDelimiter As String) As Boolean
            For Each strItem As String In astrRange.Split(","c)
                Dim strBounds() As String = strItem.Split(New String() {astrDelimiter}, StringSplitOptions.None)
                If strBounds.Length > 2 Then Return False
                Dim MinValue As New CProcessValue(strBounds(0).Trim(), m_DataType)
                Dim MaxValue As New CProcessValue(strBounds(strBounds.Length - 1).Trim(), m_DataType)
                If MinValue.IsEmpty OrElse MaxValue.IsEmpty Then Return False
                m_Mins.Add(MinValue)
                m_Maxs.Add(MaxValue)
            Next
            Return True
        End Function

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return Count = 0
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Mins.Count
            End Get
        End Property

        Public Function GetMin(ByVal anIndex As Integer) As CProcessValue
            Return DirectCast(m_Mins(anIndex), CProcessValue)
        End Function

        Public Function GetMax(ByVal anIndex As Integer) As CProcessValue
            Return DirectCast(m_Maxs(anIndex), CProcessValue)
        End Function

        ''' <summary>
        ''' The lower bound of the first item; Empty for an empty range.
        ''' </summary>
        Public ReadOnly Property Min() As CProcessValue
            Get
                If IsEmpty Then Return CProcessValue.Empty
                Return GetMin(0)
            End Get
        End Property

        ''' <summary>
        ''' The upper bound of the last item; Empty for an empty range.
        ''' </summary>
        Public ReadOnly Property Max() As CProcessValue
            Get
                If IsEmpty Then Return CProcessValue.Empty
                Return GetMax(Count - 1)
            End Get
        End Property

        ''' <summary>
        ''' True for any value when the range is empty; otherwise the value, converted to the
        ''' range's type, must lie in an item (for String: each of its characters). An empty value
        ''' lies in no non-empty range.
        ''' </summary>
        Public Function IsBetween(ByVal aValue As CProcessValue) As Boolean
            If IsEmpty Then Return True
            Dim Converted As New CProcessValue(aValue, m_DataType)
            If Converted.IsEmpty Then Return False
            If m_DataType <> TypeCode.String Then Return IsInItem(Converted)
            For Each chValue As Char In Converted.ToAnsiString()
                If Not IsInItem(New CProcessValue(CStr(chValue), TypeCode.String)) Then Return False
            Next
            Return True
        End Function

        Private Function IsInItem(ByVal aValue As CProcessValue) As Boolean
            For nItem As Integer = 0 To Count - 1
                If Compare(GetMin(nItem), aValue) <= 0 AndAlso Compare(aValue, GetMax(nItem)) <= 0 Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Compares two non-empty values of the same type; strings compare ordinally.
        ''' </summary>
        Private Shared Function Compare(ByVal aLeft As CProcessValue, ByVal aRight As CProcessValue) As Integer
            Dim LeftValue As Object = Nothing
            Dim RightValue As Object = Nothing
            aLeft.GetValue(LeftValue)
            aRight.GetValue(RightValue)
            If TypeOf LeftValue Is String Then Return String.CompareOrdinal(CStr(LeftValue), CStr(RightValue))
            Return DirectCast(LeftValue, IComparable).CompareTo(RightValue)
        End Function

        ''' <summary>
        ''' The normalized form, items joined by "," and written "v" or "min..max", e.g. "0..100".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim strItems(Count - 1) As String
            For nItem As Integer = 0 To Count - 1
                strItems(nItem) = GetMin(nItem).ToAnsiString()
                If Not GetMin(nItem).Equals(GetMax(nItem)) Then
                    strItems(nItem) &= ".." & GetMax(nItem).ToAnsiString()
                End If
            Next
            Return String.Join(",", strItems)
        End Function

    End Class

End Namespace
