' Holds eight Boolean argument properties in a lazily created CBitmask and translates them to and
' from four flag enumerations: parameter, directory, tree item and separator flags. Each Boolean
' property reads or writes one index of the bitmask through GetProperty and SetProperty. Each flag
' property maps its enum members onto those shared Booleans, so flags written through one
' enumeration can be read back through another. The object stays null, with every property reading
' False, until a setter or a flag constructor creates the bitmask, and Destruct returns it to that
' state. Shared IsX helpers supply a default when no instance is passed.
Imports ICS.Libraries.Core

Public Class CArgProperties
        Implements INullableType

    ''' <summary>
    ''' Each member is the index passed as aBit to the bitmask, so changing a value changes where
    ''' that property is stored.
    ''' </summary>
    Private Enum eProperty
        apVisible = 0
        apLocked = 1
        apWriteable = 2
        apReadable = 3
        apIndividual = 4
        apInvalid = 5
        apModified = 6
        apNonPersistent = 7
    End Enum

    ''' <summary>
    ''' Stays Nothing until the first SetProperty call. The group argument classes below treat a
    ''' null instance as "no override" and a non-null one as an override.
    ''' </summary>
    Private m_Properties As CBitmask = Nothing

    ''' <summary>
    ''' Leaves the object null: every property reads False until something is set.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs the ParameterFlags setter, which writes all seven properties it maps, so the object is
    ''' non-null even when aParameterFlags is 0.
    ''' </summary>
    Public Sub New(ByVal aParameterFlags As PrivateFunctions.TParameterFlags)
        ParameterFlags = aParameterFlags
    End Sub

    ''' <summary>
    ''' Writes only the five properties that directory flags map, creating the bitmask even for a
    ''' value of 0.
    ''' </summary>
    Public Sub New(ByVal aDirectoryFlags As PrivateFunctions.TDirectoryFlags)
        DirectoryFlags = aDirectoryFlags
    End Sub

    ''' <summary>
    ''' Writes only Visible, Locked, Readable and Writeable, creating the bitmask even for a value
    ''' of 0.
    ''' </summary>
    Public Sub New(ByVal aTreeItemFlags As PrivateFunctions.TTreeItemFlags)
        TreeItemFlags = aTreeItemFlags
    End Sub

    ''' <summary>
    ''' Writes only Visible, creating the bitmask even for a value of 0.
    ''' </summary>
    Public Sub New(ByVal aSeparatorFlags As PrivateFunctions.TSeparatorFlags)
        SeparatorFlags = aSeparatorFlags
    End Sub

    ''' <summary>
    ''' A null object reports False for every index without creating the bitmask, so reading never
    ''' changes IsNull.
    ''' </summary>
    Private Function GetProperty(ByVal aBit As Integer) As Boolean
        If (IsNull) Then Return False
        Return m_Properties.IsSet(aBit)
    End Function

    ''' <summary>
    ''' Construct must run first because the bitmask is created lazily. After any write, even of
    ''' False, IsNull is False.
    ''' </summary>
    Private Sub SetProperty(ByVal aBit As Integer, ByVal abValue As Boolean)
        Construct()
        m_Properties.Set(aBit, abValue)
    End Sub

    ''' <summary>
    ''' The helpers differ in what Nothing means. IsVisible, IsWriteable, IsReadable and IsInvalid
    ''' return True for Nothing, while IsLocked, IsModified and IsNonPersistent return False. A null
    ''' instance still reads False, so IsVisible(Nothing) is True but IsVisible(New CArgProperties)
    ''' is False.
    ''' </summary>
    Public Shared Function IsVisible(ByVal aProperties As CArgProperties) As Boolean
        If (Not aProperties Is Nothing AndAlso Not aProperties.Visible) Then Return False
        Return True
    End Function

    Public Shared Function IsLocked(ByVal aProperties As CArgProperties) As Boolean
        If (aProperties Is Nothing OrElse Not aProperties.Locked) Then Return False
        Return True
    End Function

    Public Shared Function IsWriteable(ByVal aProperties As CArgProperties) As Boolean
        If (Not aProperties Is Nothing AndAlso Not aProperties.Writeable) Then Return False
        Return True
    End Function

    Public Shared Function IsReadable(ByVal aProperties As CArgProperties) As Boolean
        If (Not aProperties Is Nothing AndAlso Not aProperties.Readable) Then Return False
        Return True
    End Function

    Public Shared Function IsInvalid(ByVal aProperties As CArgProperties) As Boolean
        If (Not aProperties Is Nothing AndAlso Not aProperties.Invalid) Then Return False
        Return True
    End Function

    Public Shared Function IsModified(ByVal aProperties As CArgProperties) As Boolean
        If (aProperties Is Nothing OrElse Not aProperties.Modified) Then Return False
        Return True
    End Function

    Public Shared Function IsNonPersistent(ByVal aProperties As CArgProperties) As Boolean
        If (aProperties Is Nothing OrElse Not aProperties.NonPersistent) Then Return False
        Return True
    End Function

    Public Property Visible() As Boolean
        Get
            Return GetProperty(eProperty.apVisible)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(eProperty.apVisible, Value)
        End Set
    End Property

    Public Property Locked() As Boolean
        Get
            Return GetProperty(eProperty.apLocked)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(eProperty.apLocked, Value)
        End Set
    End Property

    Public Property Writeable() As Boolean
        Get
            Return GetProperty(eProperty.apWriteable)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(eProperty.apWriteable, Value)
        End Set
    End Property

    Public Property Readable() As Boolean
        Get
            Return GetProperty(eProperty.apReadable)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(eProperty.apReadable, Value)
        End Set
    End Property

    ''' <summary>
    ''' Individual is mapped only by DirectoryFlags; the parameter, tree item and separator flags
    ''' neither read nor write it.
    ''' </summary>
    Public Property Individual() As Boolean
        Get
            Return GetProperty(eProperty.apIndividual)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(eProperty.apIndividual, Value)
        End Set
    End Property

    ''' <summary>
    ''' Invalid, Modified and NonPersistent are mapped only by ParameterFlags.
    ''' </summary>
    Public Property Invalid() As Boolean
        Get
            Return GetProperty(eProperty.apInvalid)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(eProperty.apInvalid, Value)
        End Set
    End Property

    Public Property Modified() As Boolean
        Get
            Return GetProperty(eProperty.apModified)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(eProperty.apModified, Value)
        End Set
    End Property

    Public Property NonPersistent() As Boolean
        Get
            Return GetProperty(eProperty.apNonPersistent)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(eProperty.apNonPersistent, Value)
        End Set
    End Property

    ''' <summary>
    ''' The getter starts from 0 and ORs in one member for each True property. For example, Visible
    ''' and Writeable True give efParamVisible Or efParamWriteable. Individual is not represented
    ''' here.
    ''' </summary>
    Public Property ParameterFlags() As PrivateFunctions.TParameterFlags
        Get
            Dim flags As PrivateFunctions.TParameterFlags = 0

            If (Visible()) Then flags = flags Or PrivateFunctions.TParameterFlags.efParamVisible
            If (Locked()) Then flags = flags Or PrivateFunctions.TParameterFlags.efParamLocked
            If (Readable()) Then flags = flags Or PrivateFunctions.TParameterFlags.efParamReadable
            If (Writeable()) Then flags = flags Or PrivateFunctions.TParameterFlags.efParamWriteable
            If (Invalid()) Then flags = flags Or PrivateFunctions.TParameterFlags.efParamInvalid
            If (Modified()) Then flags = flags Or PrivateFunctions.TParameterFlags.efParamModified
            If (NonPersistent()) Then flags = flags Or PrivateFunctions.TParameterFlags.efParamNonPersistent
            Return flags
        End Get
        Set(ByVal Value As PrivateFunctions.TParameterFlags)
            ' Each line tests that all bits of the member are present in Value and writes True or
            ' False. The setter therefore overwrites all seven mapped properties rather than only
            ' adding the ones present in Value.
            Visible = (Value And PrivateFunctions.TParameterFlags.efParamVisible) = PrivateFunctions.TParameterFlags.efParamVisible
            Locked = (Value And PrivateFunctions.TParameterFlags.efParamLocked) = PrivateFunctions.TParameterFlags.efParamLocked
            Readable = (Value And PrivateFunctions.TParameterFlags.efParamReadable) = PrivateFunctions.TParameterFlags.efParamReadable
            Writeable = (Value And PrivateFunctions.TParameterFlags.efParamWriteable) = PrivateFunctions.TParameterFlags.efParamWriteable
            Invalid = (Value And PrivateFunctions.TParameterFlags.efParamInvalid) = PrivateFunctions.TParameterFlags.efParamInvalid
            Modified = (Value And PrivateFunctions.TParameterFlags.efParamModified) = PrivateFunctions.TParameterFlags.efParamModified
            NonPersistent = (Value And PrivateFunctions.TParameterFlags.efParamNonPersistent) = PrivateFunctions.TParameterFlags.efParamNonPersistent
        End Set
    End Property

    ''' <summary>
    ''' Flags cross over through the shared Booleans. Setting ParameterFlags to efParamVisible Or
    ''' efParamLocked and then reading DirectoryFlags yields efDirVisible Or efDirLocked.
    ''' </summary>
    Public Property DirectoryFlags() As PrivateFunctions.TDirectoryFlags
        Get
            Dim flags As PrivateFunctions.TDirectoryFlags = 0

            If (Visible()) Then flags = flags Or PrivateFunctions.TDirectoryFlags.efDirVisible
            If (Locked()) Then flags = flags Or PrivateFunctions.TDirectoryFlags.efDirLocked
            If (Readable()) Then flags = flags Or PrivateFunctions.TDirectoryFlags.efDirReadable
            If (Writeable()) Then flags = flags Or PrivateFunctions.TDirectoryFlags.efDirWriteable
            If (Individual()) Then flags = flags Or PrivateFunctions.TDirectoryFlags.efDirIndividual
            Return flags
        End Get
        Set(ByVal Value As PrivateFunctions.TDirectoryFlags)
            ' Invalid, Modified and NonPersistent are left untouched here, so values set through
            ' ParameterFlags survive a later DirectoryFlags write.
            Visible = (Value And PrivateFunctions.TDirectoryFlags.efDirVisible) = PrivateFunctions.TDirectoryFlags.efDirVisible
            Locked = (Value And PrivateFunctions.TDirectoryFlags.efDirLocked) = PrivateFunctions.TDirectoryFlags.efDirLocked
            Readable = (Value And PrivateFunctions.TDirectoryFlags.efDirReadable) = PrivateFunctions.TDirectoryFlags.efDirReadable
            Writeable = (Value And PrivateFunctions.TDirectoryFlags.efDirWriteable) = PrivateFunctions.TDirectoryFlags.efDirWriteable
            Individual = (Value And PrivateFunctions.TDirectoryFlags.efDirIndividual) = PrivateFunctions.TDirectoryFlags.efDirIndividual
        End Set
    End Property

    Public Property TreeItemFlags() As PrivateFunctions.TTreeItemFlags
        Get
            Dim flags As PrivateFunctions.TTreeItemFlags = 0

            If (Visible()) Then flags = flags Or PrivateFunctions.TTreeItemFlags.efTreeItemVisible
            If (Locked()) Then flags = flags Or PrivateFunctions.TTreeItemFlags.efTreeItemLocked
            If (Readable()) Then flags = flags Or PrivateFunctions.TTreeItemFlags.efTreeItemReadable
            If (Writeable()) Then flags = flags Or PrivateFunctions.TTreeItemFlags.efTreeItemWriteable
            Return flags
        End Get
        Set(ByVal Value As PrivateFunctions.TTreeItemFlags)
            ' Only the four tree item properties are overwritten; Individual and the
            ' parameter-only properties keep their values.
            Visible = (Value And PrivateFunctions.TTreeItemFlags.efTreeItemVisible) = PrivateFunctions.TTreeItemFlags.efTreeItemVisible
            Locked = (Value And PrivateFunctions.TTreeItemFlags.efTreeItemLocked) = PrivateFunctions.TTreeItemFlags.efTreeItemLocked
            Readable = (Value And PrivateFunctions.TTreeItemFlags.efTreeItemReadable) = PrivateFunctions.TTreeItemFlags.efTreeItemReadable
            Writeable = (Value And PrivateFunctions.TTreeItemFlags.efTreeItemWriteable) = PrivateFunctions.TTreeItemFlags.efTreeItemWriteable
        End Set
    End Property

    ''' <summary>
    ''' Maps just Visible, so reading separator flags ignores every other property.
    ''' </summary>
    Public Property SeparatorFlags() As PrivateFunctions.TSeparatorFlags
        Get
            Dim flags As PrivateFunctions.TSeparatorFlags = 0

            If (Visible()) Then flags = flags Or PrivateFunctions.TSeparatorFlags.efSeparatorVisible
            Return flags
        End Get
        Set(ByVal Value As PrivateFunctions.TSeparatorFlags)
            ' Writing 0 clears Visible and still creates the bitmask.
            Visible = (Value And PrivateFunctions.TSeparatorFlags.efSeparatorVisible) = PrivateFunctions.TSeparatorFlags.efSeparatorVisible
        End Set
    End Property

#Region "####### INullableType implementation #################################################"
    ''' <summary>
    ''' True only while no property has been written since construction or the last Destruct.
    ''' </summary>
    Public ReadOnly Property IsNull() As Boolean Implements ICS.Libraries.Core.INullableType.IsNull
        Get
            Return (m_Properties Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Creates the bitmask only once, so repeated calls keep the existing bits.
    ''' </summary>
    Private Function Construct() As Boolean Implements ICS.Libraries.Core.INullableType.Construct
        If (m_Properties Is Nothing) Then m_Properties = New CBitmask
    End Function

    ''' <summary>
    ''' Drops every stored property, so all getters read False and IsNull is True again.
    ''' </summary>
    Private Sub Destruct() Implements ICS.Libraries.Core.INullableType.Destruct
        m_Properties = Nothing
    End Sub
#End Region
End Class
