Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' The argument a private function receives for a plain value. Attach and Detach act on the
''' same instance, because a new argument is made for every call. A value has no owner, so
''' Detach drops a value the function wrote and reports nothing. The flags read as 0 and the
''' icon as -1 (no icon); writes to them are ignored.
''' </summary>
Public Class CValueArgument
    Implements IFunctionArgumentEx

    Protected m_nUserLevel As Integer = 0
    Protected m_Value As CProcessValue = Nothing
    Protected m_bValueChanged As Boolean = False

    Protected Sub New()
    End Sub

    Public Sub New(ByVal aValue As CProcessValue)
        m_Value = aValue
    End Sub

    Public Overridable Sub Attach(ByVal anUserLevel As Integer) Implements IFunctionArgumentEx.Attach
        m_nUserLevel = anUserLevel
    End Sub

    Public Overridable Function Detach() As IFunctionNotify.ftEvent Implements IFunctionArgumentEx.Detach
        Return IFunctionNotify.ftEvent.ftNothing
    End Function

    Public Overridable ReadOnly Property ID() As String Implements IFunctionArgument.ID
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property Name() As String Implements IFunctionArgument.Name
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Reads Nothing for no value or an empty one, else the held object. A write that differs
    ''' from the held value is stored, converted to the held value's data type if it has one,
    ''' and marked as changed; a write that does not convert is dropped.
    ''' </summary>
    Public Overridable Property Value() As Object Implements IFunctionArgument.Value
        Get
            If m_Value Is Nothing OrElse m_Value.IsEmpty Then Return Nothing
            Dim objValue As Object = Nothing
            m_Value.GetValue(objValue)
            Return objValue
        End Get
        Set(ByVal Value As Object)
            Dim NewValue As CProcessValue = Nothing
            If m_Value Is Nothing OrElse m_Value.DataType = TypeCode.Empty Then
                NewValue = New CProcessValue(Value)
            Else
                NewValue = New CProcessValue(Value, m_Value.DataType)
            End If
            If NewValue.Equals(m_Value) OrElse (NewValue.IsEmpty AndAlso Value IsNot Nothing) Then Return
            m_Value = NewValue
            m_bValueChanged = True
        End Set
    End Property

    Public Overridable Property ParameterFlags() As TParameterFlags Implements IFunctionArgument.ParameterFlags
        Get
            Return 0
        End Get
        Set(ByVal Value As TParameterFlags)
        End Set
    End Property

    Public Overridable Property DirectoryFlags() As TDirectoryFlags Implements IFunctionArgument.DirectoryFlags
        Get
            Return 0
        End Get
        Set(ByVal Value As TDirectoryFlags)
        End Set
    End Property

    Public Overridable Property TreeItemFlags() As TTreeItemFlags Implements IFunctionArgument.TreeItemFlags
        Get
            Return 0
        End Get
        Set(ByVal Value As TTreeItemFlags)
        End Set
    End Property

    Public Overridable Property SeparatorFlags() As TSeparatorFlags Implements IFunctionArgument.SeparatorFlags
        Get
            Return 0
        End Get
        Set(ByVal Value As TSeparatorFlags)
        End Set
    End Property

    Public Overridable Property IconIndex() As Integer Implements IFunctionArgument.IconIndex
        Get
            Return -1
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Overridable Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IFunctionArgument.GetObjectFromToken
        Return Nothing
    End Function
End Class

''' <summary>
''' The argument for a parameter. The value is the parameter's value when the argument was made.
''' Flags a function writes stay local until Detach hands them to the parameter; a written value
''' goes back through SetValueModified. An icon change is written to the parameter at once.
''' </summary>
Public Class CParamArgument
    Inherits CValueArgument

    Protected m_Parameter As CParameter = Nothing
    Private m_ParameterFlags As New CArgProperties
    Private m_bIconChanged As Boolean = False

    Public Sub New(ByVal aParameter As CParameter)
        MyBase.New(aParameter.Value)
        m_Parameter = aParameter
    End Sub

    ''' <summary>
    ''' Returns ftArgState for changed flags or icon, ftArgValue when the parameter took a written
    ''' value, both ORed, or ftNothing.
    ''' </summary>
    Public Overrides Function Detach() As IFunctionNotify.ftEvent
        Dim evResult As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        If Not m_ParameterFlags.IsNull Then
            m_Parameter.ArgProperties = m_ParameterFlags
            evResult = evResult Or IFunctionNotify.ftEvent.ftArgState
        End If
        If m_bIconChanged Then evResult = evResult Or IFunctionNotify.ftEvent.ftArgState
        If m_bValueChanged Then
            If m_Parameter.SetValueModified(New CProcessValue(m_Value, m_Parameter.DataType)) Then
                evResult = evResult Or IFunctionNotify.ftEvent.ftArgValue
            End If
        End If
        Return evResult
    End Function

    Public Overrides ReadOnly Property ID() As String
        Get
            Return m_Parameter.Name
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Parameter.Name
        End Get
    End Property

    ''' <summary>
    ''' A write becomes a local override only when it differs from the parameter's flags; an
    ''' equal write drops an earlier override.
    ''' </summary>
    Public Overrides Property ParameterFlags() As TParameterFlags
        Get
            If Not m_ParameterFlags.IsNull Then Return m_ParameterFlags.ParameterFlags
            Return m_Parameter.ArgProperties.ParameterFlags
        End Get
        Set(ByVal Value As TParameterFlags)
            If m_Parameter.ArgProperties.ParameterFlags <> Value Then m_ParameterFlags = New CArgProperties(Value) Else m_ParameterFlags = New CArgProperties
        End Set
    End Property

    Public Overrides Property IconIndex() As Integer
        Get
            Return m_Parameter.IconIndex
        End Get
        Set(ByVal Value As Integer)
            If m_Parameter.IconIndex = Value Then Return
            m_Parameter.IconIndex = Value
            m_bIconChanged = True
        End Set
    End Property

    ''' <summary>
    ''' The parameter's property named by the token, as text; Nothing when it has none.
    ''' </summary>
    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        Dim value As CProcessValue = m_Parameter.GetValueFromTypeKey(a_strToken, "_PARAMETER")
        If value Is CProcessValue.Empty Then Return Nothing
        Return value.ToString()
    End Function
End Class

''' <summary>
''' The argument for a separator. It has no value; only the visible flag can be changed, and
''' Detach hands a changed flag to the separator.
''' </summary>
Public Class CSeparatorArgument
    Inherits CValueArgument

    Protected m_Separator As CSeparator = Nothing
    Private m_SeparatorFlags As New CArgProperties

    Public Sub New(ByVal aSeparator As CSeparator)
        MyBase.New()
        m_Separator = aSeparator
    End Sub

    Public Overrides Function Detach() As IFunctionNotify.ftEvent
        If m_SeparatorFlags.IsNull Then Return IFunctionNotify.ftEvent.ftNothing
        m_Separator.ArgProperties = m_SeparatorFlags
        Return IFunctionNotify.ftEvent.ftArgState
    End Function

    Public Overrides ReadOnly Property ID() As String
        Get
            Return m_Separator.Name
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Separator.Name
        End Get
    End Property

    Public Overrides Property SeparatorFlags() As TSeparatorFlags
        Get
            If Not m_SeparatorFlags.IsNull Then Return m_SeparatorFlags.SeparatorFlags
            Return m_Separator.ArgProperties.SeparatorFlags
        End Get
        Set(ByVal Value As TSeparatorFlags)
            If m_Separator.ArgProperties.SeparatorFlags <> Value Then m_SeparatorFlags = New CArgProperties(Value) Else m_SeparatorFlags = New CArgProperties
        End Set
    End Property

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        Dim value As CProcessValue = m_Separator.GetValueFromTypeKey(a_strToken, "_SEPARATOR")
        If value Is CProcessValue.Empty Then Return Nothing
        Return value.ToString()
    End Function
End Class
