' Depends and value classes for a parameter. CParamValueDepend offers the parameter itself as a
' private-function argument. CParamValueClass and CParamStringClass convert between raw and
' display values through an optional conversion depend. CParamRangeDepend produces a "min..max"
' range text that CParamRangeLimDepend parses back to return one limit. CParamPropDepend forwards
' a named property to a fixed depend. CParamValueClass multiplies a value by the conversion factor
' on the way to display and divides by it on the way back, so display-to-raw needs a nonzero
' factor.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel

Public Class CParamValueDepend : Inherits CProcessValueDepend : Implements IPrivateFunctionArg, IViewProperty, IControlingDepend

	Private m_Block As CBlock = Nothing
	Public Sub New(ByVal aBlock As CBlock, ByVal aParam As CParameter)
		MyBase.New(aParam)
		m_Block = aBlock
	End Sub

	Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
		Get
			' A new CParamArgument is built on every read, so each AttachArgs call attaches a
			' fresh object.
			Return New CParamArgument(CType(m_ProcessTag, CParameter))
		End Get
	End Property

	Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
		Get
			Return Nothing
		End Get
	End Property

	Public Overridable Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
		CType(m_ProcessTag, CParameter).SetEnabled(astrProperty, abValue)
	End Sub

	Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
		Get
			Return New CParameter() {CType(m_ProcessTag, CParameter)}
		End Get
	End Property

End Class

Public Class CParamValueClass : Inherits CParameterClass

	Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
		MyBase.New(aParam, astrProperty, aEdit, aConv)
	End Sub

	''' <summary>
	''' Empty and non-numeric values pass through untouched; the result keeps the input's data type.
	''' </summary>
	Protected Function DoScaling(ByVal aValue As CProcessValue, ByVal aConvFactor As CProcessValue, ByVal abRawToDisplay As Boolean) As CProcessValue
		If aValue.IsEmpty Then Return aValue
		Dim dValue As Double = 0.0
		If aValue.GetConvertValue(dValue) = CVariantValue.eConvertValue.cvFailed Then Return aValue
		Dim dFactor As Double = 1.0
		If Not aConvFactor.IsEmpty Then
			' The factor stays 1.0 when it is empty or is a string that reports IsNull, leaving
			' the value unchanged.
			If Not aConvFactor.IsString OrElse Not aConvFactor.IsNull Then
				aConvFactor.GetConvertValue(dFactor)
			End If
		End If
		' E.g. raw 25 with factor 0.1 displays as 2.5; parsing 2.5 divides by 0.1 and gives back
		' 25.
		If abRawToDisplay Then
			dValue *= dFactor
		Else
			If dFactor = 0 Then
				CTraceLog.TraceError("Parameter divison by zero at conversion")
				Return CProcessValue.Empty
			End If
			dValue /= dFactor
		End If
		Return New CProcessValue(dValue, aValue.DataType)
	End Function

	Protected Function DoConversion(ByVal aValue As CProcessValue, ByVal abRawToDisplay As Boolean, ByRef abScaled As Boolean) As CProcessValue
		Dim Result As CProcessValue = CProcessValue.Empty
		' When DoIfConversionFunction returns Nothing, the value it wrote to Result is final;
		' otherwise the returned depend's value is the scale factor.
		Dim ConvDepend As CProcessDepend = DoIfConversionFunction(aValue, abRawToDisplay, Result)
		If ConvDepend Is Nothing Then
			abScaled = False
			Return Result
		Else
			Dim ConvValue As CProcessValue = ConvDepend.Value
			abScaled = True
			' An empty factor returns the value unscaled, yet abScaled is still True.
			If ConvValue.IsEmpty Then Return aValue
			Return DoScaling(aValue, ConvValue, abRawToDisplay)
		End If
	End Function

	Protected Overrides Function GetValue() As CProcessValue
		Dim bScaled As Boolean = False
		Dim ScaledValue As CProcessValue = DoConversion(m_ProcessTag.Value, True, bScaled)
		' Scaled values are formatted into display text; unscaled ones are returned as produced.
		If bScaled Then Return New CProcessValue(MyBase.Format(ScaledValue, Nothing), TypeCode.String)
		Return ScaledValue
	End Function

	Protected Overrides ReadOnly Property ClassName() As String
		Get
			Return "VALUE"
		End Get
	End Property

	Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
		Dim bScaled As Boolean = False
		Dim ScaleValue As CProcessValue = DoConversion(aValue, True, bScaled)
		If bScaled Then Return MyBase.Format(ScaleValue, aParameter)
		Return ScaleValue.ToString
	End Function

	Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
		Dim bScaled As Boolean = False
		Dim StringValue As New CProcessValue(astrValue, TypeCode.String)
		Dim StdValue As CProcessValue = DoConversion(StringValue, False, bScaled)
		' The converted value is cast back to the parameter's data type; bScaled is not needed
		' here.
		Return New CProcessValue(StdValue, m_ProcessTag.DataType)
	End Function

End Class

Public Class CParamStringClass : Inherits CParameterClass

	Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
		MyBase.New(aParam, astrProperty, aEdit, aConv)
	End Sub

	Protected Overrides Function GetValue() As CProcessValue
		Dim Result As CProcessValue = CProcessValue.Empty
		' When a conversion depend is returned, it is not applied here, and the raw tag value is
		' shown as precision text.
		If DoIfConversionFunction(m_ProcessTag.Value, True, Result) IsNot Nothing Then
			Result = m_ProcessTag.Value
		End If
		Return New CProcessValue(Result.ToPrecisionString, TypeCode.String)
	End Function

	Protected Overrides ReadOnly Property ClassName() As String
		Get
			Return "_STRING"
		End Get
	End Property

	Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
		Dim Result As CProcessValue = CProcessValue.Empty
		' Nothing means the value written to Result is used; a returned depend sends the value to
		' the base formatting instead.
		If DoIfConversionFunction(aValue, True, Result) Is Nothing Then
			Return Result.ToString
		End If
		Return MyBase.Format(aValue, aParameter)
	End Function

	Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
		Dim StringValue As CProcessValue = New CProcessValue(astrValue, TypeCode.String)
		Dim Result As CProcessValue = CProcessValue.Empty
		If DoIfConversionFunction(StringValue, False, Result) Is Nothing Then
			Return Result
		End If
		Return MyBase.Parse(astrValue, aParameter)
	End Function

End Class

Public Class CParamRangeDepend : Inherits CProcessTagDepend

	Private m_MinDepend As CProcessDepend = Nothing
	Private m_MaxDepend As CProcessDepend = Nothing

	Public Sub New(ByVal aParam As CParameter)
		MyBase.New(aParam)
	End Sub

	Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
		' With no minimum the range is invalid; with only a minimum, that depend already holds the
		' whole range.
		If m_MinDepend Is Nothing Then Return CInvalidDepend.Exemplar

		If m_MaxDepend Is Nothing Then Return m_MinDepend

		' Each side is resolved, and an invalid side is returned as is so the failure propagates.
		Dim Depend As CProcessDepend = m_MinDepend.Resolve(Me)
		If Not Depend.IsValid Then Return Depend
		Dim strMin As String = Depend.Value.ToAnsiString

		Depend = m_MaxDepend.Resolve(Me)
		If Not Depend.IsValid Then Return Depend
		Dim strMax As String = Depend.Value.ToAnsiString

		' E.g. minimum 0 and maximum 100 give the constant text "0..100", which Range parses back.
		Return New CConstValueDepend(strMin & ".." & strMax)
	End Function

	Public Function Parse(ByVal aParser As CTrovisDependParser, ByVal aParam As CParameter, _
			ByVal astrRange As String, ByVal astrProperty As String) As Boolean

		Dim Range As CProcessRange = Nothing
		' Range functions skip literal parsing; a non-empty literal range is stored as one
		' constant depend.
		If Not CTrovisDependParser.IsRangeFunc(astrRange) Then
			Range = CProcessRange.TryParse(astrRange, aParam.DataType)
		End If
		If Range IsNot Nothing AndAlso Not Range.IsEmpty Then
			m_MinDepend = New CConstValueDepend(Range.ToString)
			m_MaxDepend = Nothing
			m_MinDepend.AddControlDepend(Me)
			Return True
		End If

		' Otherwise the text is split at its first "..", e.g. "P1 .. P2" gives the expressions P1
		' and P2; without a delimiter the whole text is one expression that must yield a range.
		Dim ixDelim As Integer = astrRange.IndexOf("..")
		If ixDelim = -1 Then
			m_MinDepend = aParser.ParseProperty(astrProperty, astrRange)
			m_MaxDepend = Nothing
			m_MinDepend.AddControlDepend(Me)
		Else
			Dim strMin As String = astrRange.Substring(0, ixDelim)
			Dim strMax As String = astrRange.Substring(ixDelim + "..".Length)
			m_MinDepend = aParser.ParseProperty(astrProperty, strMin.Trim)
			m_MaxDepend = aParser.ParseProperty(astrProperty, strMax.Trim)
			m_MinDepend.AddControlDepend(Me)
			m_MaxDepend.AddControlDepend(Me)
		End If

		' A missing maximum is Nothing, not the invalid exemplar, so single-source ranges are
		' judged by the minimum alone.
		Return Not m_MinDepend Is CInvalidDepend.Exemplar AndAlso _
			Not m_MaxDepend Is CInvalidDepend.Exemplar
	End Function

	Public ReadOnly Property Range() As CProcessRange
		Get
			' Resolves and parses the range text again on each read, using the parameter's data
			' type.
			Return CProcessRange.Parse(Resolve(Me).ValueIfString, m_ProcessTag.DataType)
		End Get
	End Property

	Public Overrides ReadOnly Property Name() As String
		Get
			Return String.Format("[PR]{0}.Range", m_ProcessTag.Name)
		End Get
	End Property

End Class

Public Class CParamRangeLimDepend : Inherits CProcessDepend : Implements IPrivateFunctionArg

	Private m_Depend As CParamRangeDepend = Nothing
	''' <summary>
	''' Defaults to the minimum until Parse sets it.
	''' </summary>
	Private m_bIsMin As Boolean = True

	Public Sub New(ByVal aDepend As CParamRangeDepend)
		m_Depend = aDepend
	End Sub

	Protected Overrides Function GetValue() As CProcessValue
		' Each read re-resolves the whole range before picking one limit.
		Dim Range As CProcessRange = m_Depend.Range
		If m_bIsMin Then Return Range.Min
		Return Range.Max
	End Function

	Public Function Parse(ByVal astrProperty As String) As Boolean
		' Only the texts Min and Max are accepted; any other text returns False and leaves this
		' set to the maximum.
		m_bIsMin = astrProperty = "Min"
		If Not m_bIsMin AndAlso Not astrProperty = "Max" Then Return False
		Return True
	End Function

	Public Overrides ReadOnly Property Name() As String
		Get
			Dim strProperty As String = Nothing
			If m_bIsMin Then
				strProperty = "Min"
			Else
				strProperty = "Max"
			End If
			Return String.Format("{0}.{1}", _
				m_Depend.Name, strProperty)
		End Get
	End Property

	Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
		Get
			' Wraps the limit current at the time of reading, not a link to the range.
			Return New CValueArgument(GetValue())
		End Get
	End Property

	Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
		Get
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
		Get
			Return Nothing
		End Get
	End Property

End Class
Public Class CParamPropDepend : Inherits CProcessTagDepend

	Private m_strProperty As String = String.Empty
	Private m_Depend As CProcessDepend = Nothing
	Public Sub New(ByVal astrProperty As String, ByVal aParam As CParameter, ByVal aDepend As CProcessDepend)
		MyBase.New(aParam)
		m_strProperty = astrProperty
		m_Depend = aDepend
	End Sub

	Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
		' Without a target depend the property is invalid.
		If m_Depend Is Nothing Then Return CInvalidDepend.Exemplar
		Return m_Depend
	End Function

	Public Overrides ReadOnly Property Name() As String
		Get
			Return String.Format("[Property]{0}.{1}", m_ProcessTag.Name, m_strProperty)
		End Get
	End Property

End Class
