' A named group item whose only adjustable view flag is visibility; locked, readable and writeable
' are fixed. Its label and other texts are read by name from an optional dependency record,
' through GetPropertyValue.
Imports ICS.Libraries

Public Class CSeparator
	Implements IGroupItemProperties

	Private m_strName As String = String.Empty
	Private m_Dependences As CTrovisDependRecord = Nothing
	Private m_ViewProperties As New CParamProperties
	Public Sub New(ByVal astrName As String)
		m_ViewProperties.Create()
		m_strName = astrName
	End Sub
	Public WriteOnly Property Dependences() As CTrovisDependRecord
		Set(ByVal Value As CTrovisDependRecord)
			m_Dependences = Value
		End Set
	End Property
	''' <summary>
	''' Without a record the null dependency exemplar is resolved instead; the value is returned
	''' without type conversion.
	''' </summary>
	Public Function GetPropertyValue(ByVal astrPropName As String) As ProcessModel.CProcessValue
		Dim DependRecord As ProcessModel.CProcessDepend = ProcessModel.CNullDepend.Exemplar
		If Not m_Dependences Is Nothing Then
			DependRecord = m_Dependences.GetDepend(astrPropName)
		End If
		DependRecord = DependRecord.Resolve(Nothing)
		Return DependRecord.Value
	End Function
	Public Function GetPropertyString(ByVal astrPropName As String) As String
		Return GetPropertyValue(astrPropName).ToString
	End Function
	Public Overridable ReadOnly Property Name() As String
		Get
			Return m_strName
		End Get
	End Property
	''' <summary>
	''' Comes from the Name property of the dependencies, not from m_strName.
	''' </summary>
	Public Overridable ReadOnly Property Label() As String
		Get
			Return GetPropertyString("Name")
		End Get
	End Property
	''' <summary>
	''' Only Visible is carried; the setter ignores the other fields and the getter leaves them at
	''' their defaults.
	''' </summary>
	Public Property ArgProperties() As CArgProperties
		Get
			Dim aArgProperties As New CArgProperties
			aArgProperties.Visible = IsVisible
			Return aArgProperties
		End Get
		Set(ByVal Value As CArgProperties)
			m_ViewProperties.SetEnabled(CParamProperties.eProperties.ptVisible, Value.Visible)
		End Set
	End Property
	''' <summary>
	''' astrType is ignored.
	''' </summary>
	Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As ProcessModel.CProcessValue
		Return GetPropertyValue(astrKey)
	End Function
	Public ReadOnly Property IsVisible() As Boolean Implements IGroupItemProperties.IsVisible
		Get
			Return m_ViewProperties.IsVisible()
		End Get
	End Property
	Public ReadOnly Property IsLocked() As Boolean Implements IGroupItemProperties.IsLocked
		Get
			Return False
		End Get
       End Property

       Public ReadOnly Property IsReadable() As Boolean Implements IGroupItemProperties.IsReadable
           Get
               Return True
           End Get
       End Property

       Public ReadOnly Property IsWriteable() As Boolean Implements IGroupItemProperties.IsWriteable
           Get
               Return True
           End Get
       End Property

   End Class
