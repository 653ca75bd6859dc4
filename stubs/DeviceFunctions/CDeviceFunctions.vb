' A small stand-in for a device's private-function DLL: the functions that a device's function
' table names, called by name through reflection.
Imports System.Globalization
Imports MIDETRA.DTM.PrivateFunctions

Namespace DeviceFunctions

    ''' <summary>
    ''' The private functions of the device. Each takes the argument array and the environment and
    ''' computes its result from the argument values. Numbers are read with the invariant culture.
    ''' </summary>
    Public Class CDeviceFunctions

        ''' <summary>
        ''' True when every argument's value is a number of 0 or more; True without arguments.
        ''' </summary>
        Public Shared Function IsPositive(ByVal aArgs() As IFunctionArgument, ByVal aEnv As IAppEnvironment) As Boolean
            For Each Arg As IFunctionArgument In aArgs
                Dim fValue As Double = 0
                If Not ReadNumber(Arg.Value, fValue) OrElse fValue < 0 Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' The greatest numeric argument value; values that are not numbers are skipped. NaN when
        ''' no argument is a number.
        ''' </summary>
        Public Shared Function Max(ByVal aArgs() As IFunctionArgument, ByVal aEnv As IAppEnvironment) As Double
            Dim fMax As Double = Double.NaN
            For Each Arg As IFunctionArgument In aArgs
                Dim fValue As Double = 0
                If ReadNumber(Arg.Value, fValue) AndAlso (Double.IsNaN(fMax) OrElse fValue > fMax) Then fMax = fValue
            Next
            Return fMax
        End Function

        ''' <summary>
        ''' Conversion between a raw integer and its hex display text. aArgs(0) is the direction
        ''' (True: raw to display), aArgs(1) the value. Raw to display: 26 gives "0x1A". Display to
        ''' raw: "0x1A" or "1A" gives "26". Nothing when the value cannot be read.
        ''' </summary>
        Public Shared Function HexConvert(ByVal aArgs() As IFunctionArgument, ByVal aEnv As IAppEnvironment) As String
            If CBool(aArgs(0).Value) Then
                Dim fValue As Double = 0
                If Not ReadNumber(aArgs(1).Value, fValue) Then Return Nothing
                Return "0x" & CLng(fValue).ToString("X", CultureInfo.InvariantCulture)
            End If
            Dim strText As String = Convert.ToString(aArgs(1).Value, CultureInfo.InvariantCulture).Trim()
            If strText.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then strText = strText.Substring(2)
            Dim nValue As Long = 0
            If Not Long.TryParse(strText, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, nValue) Then Return Nothing
            Return nValue.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Writes the value of aArgs(1) into aArgs(0).
        ''' </summary>
        Public Shared Function Assign(ByVal aArgs() As IFunctionArgument, ByVal aEnv As IAppEnvironment) As Boolean
            aArgs(0).Value = aArgs(1).Value
            Return True
        End Function

        ''' <summary>
        ''' A new editor control that shows the value of aArgs(0).
        ''' </summary>
        Public Shared Function CreateEditor(ByVal aArgs() As IFunctionArgument, ByVal aEnv As IAppEnvironment) As Object
            Return New CValueEditor(aArgs(0).Value)
        End Function

        ''' <summary>
        ''' Reads a number from a numeric value or from text; False for anything else.
        ''' </summary>
        Private Shared Function ReadNumber(ByVal aValue As Object, ByRef afValue As Double) As Boolean
            If TypeOf aValue Is String Then
                Return Double.TryParse(CStr(aValue), NumberStyles.Float, CultureInfo.InvariantCulture, afValue)
            End If
            Select Case Convert.GetTypeCode(aValue)
                Case TypeCode.SByte To TypeCode.Decimal
                    afValue = Convert.ToDouble(aValue, CultureInfo.InvariantCulture)
                    Return True
            End Select
            Return False
        End Function
    End Class

End Namespace
