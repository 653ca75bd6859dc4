Imports ICS.Libraries.ProcessModel

''' <summary>
''' Base of the parameter classes (PARAMCLASS cell). It keeps the edit depend (a format such as
''' "%5.2f", a label column pair or a control function) and the conversion depend (a scale
''' factor, a conversion function or a label table name). One class object serves all
''' same-named parameters of the blocks, so Format and Parse use the parameter passed in and fall
''' back to the class's own tag only when that is Nothing.
''' </summary>
Public MustInherit Class CParameterClass
    Inherits CProcessTagDepend

    Private m_strClassName As String = String.Empty
    Private m_EditDepend As CProcessDepend = Nothing
    Private m_ConvDepend As CProcessDepend = Nothing

    Protected Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
        MyBase.New(aParam)
        m_strClassName = astrProperty
        m_EditDepend = aEdit
        m_ConvDepend = aConv
    End Sub

    ''' <summary>
    ''' Returns Nothing for Nothing and for depends of other types.
    ''' </summary>
    Public Shared Function [TryCast](ByVal aDepend As CProcessDepend) As CParameterClass
        If Not TypeOf aDepend Is CParameterClass Then Return Nothing
        Return DirectCast(aDepend, CParameterClass)
    End Function

    Public ReadOnly Property EditDepend() As CProcessDepend
        Get
            Return m_EditDepend
        End Get
    End Property

    Protected ReadOnly Property ConversionDepend() As CProcessDepend
        Get
            Return m_ConvDepend
        End Get
    End Property

    Public Overridable ReadOnly Property IsControl() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The class text given at construction, e.g. "COMBOBOX".
    ''' </summary>
    Protected Overridable ReadOnly Property ClassName() As String
        Get
            Return m_strClassName
        End Get
    End Property

    ''' <summary>
    ''' -1: the class has no icon of its own.
    ''' </summary>
    Public Overridable ReadOnly Property ValueIconIndex() As Integer
        Get
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' False: a class without a label table has no discrete values.
    ''' </summary>
    Public Overridable Function GetRawDispValues(ByVal aRange As CProcessRange, ByRef aValues As CProcessValue(), ByRef astrRawDispValues As String()) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A value is formatted with the printf format of the edit depend when its text starts with
    ''' "%", e.g. "%5.2f" of 3.14159 gives " 3.14"; otherwise, and for an empty value ("#NDEF#"),
    ''' its own text is returned. A function in the edit depend is never evaluated here.
    ''' </summary>
    Public Overridable Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        If aValue.IsEmpty Then Return aValue.ToString
        Dim strFormat As String = String.Empty
        Dim Edit As CProcessDepend = m_EditDepend.Resolve(Nothing)
        If CFunctionDepend.TryCast(Edit) Is Nothing Then strFormat = Edit.ValueIfString
        If Not strFormat.StartsWith("%") Then Return aValue.ToString
        Return FormatPrintf(strFormat, aValue)
    End Function

    Public Function Format(ByVal aParameter As CParameter) As String
        Return Format(aParameter.Value, aParameter)
    End Function

    ''' <summary>
    ''' The text converted to the data type of the parameter (of the class's own tag when
    ''' aParameter is Nothing).
    ''' </summary>
    Public Overridable Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Return New CProcessValue(New CProcessValue(astrValue, TypeCode.String), GetDataType(aParameter))
    End Function

    ''' <summary>
    ''' Nothing to resolve; returns the number of view properties resolved (0).
    ''' </summary>
    Public Overridable Function ResolveViewProperties() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' When the conversion depend resolves to a function, runs it as conversion function with
    ''' (direction, value), puts its text into aResult and returns Nothing. Otherwise returns the
    ''' resolved conversion depend, whose value is the scale factor, and leaves aResult.
    ''' </summary>
    Protected Function DoIfConversionFunction(ByVal aValue As CProcessValue, ByVal abRawToDisplay As Boolean, ByRef aResult As CProcessValue) As CProcessDepend
        Dim Conv As CProcessDepend = m_ConvDepend.Resolve(Nothing)
        Dim Func As CFunctionDepend = CFunctionDepend.TryCast(Conv)
        If Func Is Nothing Then Return Conv
        Dim bCalled As Boolean = False
        Dim strResult As String = New CDependAction(Func, CCallContext.eAction.aaUnkown).ExecuteConversion(abRawToDisplay, aValue, bCalled)
        aResult = New CProcessValue(strResult, TypeCode.String)
        Return Nothing
    End Function

    Protected Function GetDataType(ByVal aParameter As CParameter) As TypeCode
        If aParameter Is Nothing Then Return m_ProcessTag.DataType
        Return aParameter.DataType
    End Function

    ''' <summary>
    ''' C printf formatting of one value, invariant culture. Each conversion
    ''' %[flags][width][.precision]d|i|x|X|o|f|e|E|g|G|s formats aValue; flags are "-" (left
    ''' justify), "+" and " " (sign), "0" (zero padding) and "#" (0x/0 prefix for x/o, trailing
    ''' zeros kept for g). "%%" gives "%", other text is copied. A value that is not numeric is
    ''' written as text by a numeric conversion.
    ''' </summary>
    Private Shared Function FormatPrintf(ByVal astrFormat As String, ByVal aValue As CProcessValue) As String
        Dim Result As New System.Text.StringBuilder
        Dim nPos As Integer = 0
        While nPos < astrFormat.Length
            Dim c As Char = astrFormat(nPos)
            nPos += 1
            If c <> "%"c OrElse nPos >= astrFormat.Length Then
                Result.Append(c)
            ElseIf astrFormat(nPos) = "%"c Then
                Result.Append("%"c)
                nPos += 1
            Else
                Dim nStart As Integer = nPos - 1
                Dim strFlags As String = String.Empty
                While nPos < astrFormat.Length AndAlso "-+ 0#".IndexOf(astrFormat(nPos)) <> -1
                    strFlags &= astrFormat(nPos)
                    nPos += 1
                End While
                Dim nWidth As Integer = ReadNumber(astrFormat, nPos)
                Dim nPrecision As Integer = -1
                If nPos < astrFormat.Length AndAlso astrFormat(nPos) = "."c Then
                    nPos += 1
                    nPrecision = Math.Max(ReadNumber(astrFormat, nPos), 0)
                End If
                If nPos < astrFormat.Length AndAlso "dixXofeEgGs".IndexOf(astrFormat(nPos)) <> -1 Then
                    Result.Append(FormatOne(aValue, strFlags, nWidth, nPrecision, astrFormat(nPos)))
                    nPos += 1
                Else
                    Result.Append(astrFormat.Substring(nStart, nPos - nStart))
                End If
            End If
        End While
        Return Result.ToString
    End Function

    ''' <summary>
    ''' Reads the decimal digits at anPos and moves past them; -1 when there are none.
    ''' </summary>
    Private Shared Function ReadNumber(ByVal astrFormat As String, ByRef anPos As Integer) As Integer
        Dim nStart As Integer = anPos
        While anPos < astrFormat.Length AndAlso Char.IsDigit(astrFormat(anPos))
            anPos += 1
        End While
        If anPos = nStart Then Return -1
        Return Integer.Parse(astrFormat.Substring(nStart, anPos - nStart), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function FormatOne(ByVal aValue As CProcessValue, ByVal astrFlags As String, ByVal anWidth As Integer, ByVal anPrecision As Integer, ByVal acConversion As Char) As String
        Dim bLeft As Boolean = astrFlags.IndexOf("-"c) <> -1
        Dim bAlternate As Boolean = astrFlags.IndexOf("#"c) <> -1
        If acConversion = "s"c Then
            Dim strText As String = aValue.ToString
            If anPrecision >= 0 AndAlso anPrecision < strText.Length Then strText = strText.Substring(0, anPrecision)
            Return Pad(String.Empty, strText, anWidth, bLeft, False)
        End If

        Dim dValue As Double = 0.0
        If aValue.GetConvertValue(dValue) = ICS.Libraries.Core.CVariantValue.eConvertValue.cvFailed Then
            Return Pad(String.Empty, aValue.ToString, anWidth, bLeft, False)
        End If

        Dim Invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim strPrefix As String = String.Empty
        Dim strDigits As String
        Select Case acConversion
            Case "x"c, "X"c, "o"c
                Dim nValue As Long = CLng(Math.Truncate(dValue))
                If acConversion = "o"c Then
                    strDigits = Convert.ToString(nValue, 8)
                    If bAlternate AndAlso Not strDigits.StartsWith("0") Then strDigits = "0" & strDigits
                Else
                    strDigits = Convert.ToString(nValue, 16)
                    If bAlternate AndAlso nValue <> 0 Then strPrefix = "0x"
                    If acConversion = "X"c Then
                        strDigits = strDigits.ToUpperInvariant
                        strPrefix = strPrefix.ToUpperInvariant
                    End If
                End If
                If anPrecision >= 0 Then strDigits = strDigits.PadLeft(anPrecision, "0"c)
            Case Else
                If dValue < 0 Then
                    strPrefix = "-"
                ElseIf astrFlags.IndexOf("+"c) <> -1 Then
                    strPrefix = "+"
                ElseIf astrFlags.IndexOf(" "c) <> -1 Then
                    strPrefix = " "
                End If
                Dim dAbs As Double = Math.Abs(dValue)
                Select Case acConversion
                    Case "d"c, "i"c
                        strDigits = Math.Truncate(dAbs).ToString("0", Invariant)
                        If anPrecision >= 0 Then strDigits = strDigits.PadLeft(anPrecision, "0"c)
                    Case "f"c
                        If anPrecision < 0 Then anPrecision = 6
                        strDigits = dAbs.ToString("F" & anPrecision.ToString(Invariant), Invariant)
                    Case "e"c, "E"c
                        If anPrecision < 0 Then anPrecision = 6
                        strDigits = FormatExponent(dAbs, anPrecision, acConversion = "E"c)
                    Case Else
                        strDigits = FormatGeneral(dAbs, anPrecision, acConversion = "G"c, bAlternate)
                End Select
        End Select
        Dim bZero As Boolean = astrFlags.IndexOf("0"c) <> -1 AndAlso Not bLeft
        ' As in C, a precision given for an integer conversion turns the 0 flag off.
        If anPrecision >= 0 AndAlso "dixXo".IndexOf(acConversion) <> -1 Then bZero = False
        Return Pad(strPrefix, strDigits, anWidth, bLeft, bZero)
    End Function

    ''' <summary>
    ''' d.ddde+XX with at least two exponent digits, e.g. 1234.5 with precision 2 gives "1.23e+03".
    ''' </summary>
    Private Shared Function FormatExponent(ByVal adValue As Double, ByVal anPrecision As Integer, ByVal abUpper As Boolean) As String
        Dim strMask As String = "0"
        If anPrecision > 0 Then strMask &= "." & New String("0"c, anPrecision)
        If abUpper Then
            strMask &= "E+00"
        Else
            strMask &= "e+00"
        End If
        Return adValue.ToString(strMask, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' %g: precision P significant digits (default 6, 0 counts as 1); fixed notation when the
    ''' exponent X satisfies -4 &lt;= X &lt; P, exponent notation otherwise; trailing zeros are
    ''' removed unless abAlternate.
    ''' </summary>
    Private Shared Function FormatGeneral(ByVal adValue As Double, ByVal anPrecision As Integer, ByVal abUpper As Boolean, ByVal abAlternate As Boolean) As String
        If anPrecision < 0 Then anPrecision = 6
        If anPrecision = 0 Then anPrecision = 1
        Dim strExp As String = FormatExponent(adValue, anPrecision - 1, abUpper)
        Dim nExpPos As Integer = strExp.IndexOfAny(New Char() {"e"c, "E"c})
        Dim nExponent As Integer = Integer.Parse(strExp.Substring(nExpPos + 1), Globalization.CultureInfo.InvariantCulture)
        Dim strMantissa As String
        Dim strSuffix As String = String.Empty
        If nExponent >= -4 AndAlso nExponent < anPrecision Then
            strMantissa = adValue.ToString("F" & (anPrecision - 1 - nExponent).ToString(Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture)
        Else
            strMantissa = strExp.Substring(0, nExpPos)
            strSuffix = strExp.Substring(nExpPos)
        End If
        If Not abAlternate AndAlso strMantissa.IndexOf("."c) <> -1 Then
            strMantissa = strMantissa.TrimEnd("0"c).TrimEnd("."c)
        End If
        Return strMantissa & strSuffix
    End Function

    ''' <summary>
    ''' Pads sign/prefix and digits to anWidth: spaces on the right when abLeft, zeros between
    ''' prefix and digits when abZero, spaces on the left otherwise.
    ''' </summary>
    Private Shared Function Pad(ByVal astrPrefix As String, ByVal astrDigits As String, ByVal anWidth As Integer, ByVal abLeft As Boolean, ByVal abZero As Boolean) As String
        Dim nFill As Integer = anWidth - astrPrefix.Length - astrDigits.Length
        If nFill <= 0 Then Return astrPrefix & astrDigits
        If abLeft Then Return astrPrefix & astrDigits & New String(" "c, nFill)
        If abZero Then Return astrPrefix & New String("0"c, nFill) & astrDigits
        Return New String(" "c, nFill) & astrPrefix & astrDigits
    End Function

End Class
