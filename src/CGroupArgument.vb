' Exposes a group as a directory argument whose directory and tree item flags can be overridden
' per argument. Each override lives in a CArgProperties that stays null until a differing value is
' set. Getters fall back to the group's properties for m_nUserLevel, and Detach hands any
' overrides back to the group.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog

Public Class CGroupArgument
    Inherits CValueArgument

    Private m_Group As CGroup = Nothing
    ''' <summary>
    ''' Null means no directory override; a non-null instance holds an override even when its flags
    ''' are 0.
    ''' </summary>
    Private m_DirectoryFlags As New CArgProperties
    Private m_TreeItemFlags As New CArgProperties

    Public Sub New(ByVal aGroup As CGroup)
        m_Group = aGroup
    End Sub

    ''' <summary>
    ''' The group is called only when at least one override exists, and it receives Nothing for the
    ''' side without one. With no overrides, ftNothing is returned and the group is not touched.
    ''' </summary>
    Public Overrides Function Detach() As IFunctionNotify.ftEvent
        Dim evResult As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        Dim dirProperties As CArgProperties = Nothing
        Dim treeProperties As CArgProperties = Nothing

        If (Not m_DirectoryFlags.IsNull) Then
            dirProperties = m_DirectoryFlags
            evResult = IFunctionNotify.ftEvent.ftArgState
        End If

        If (Not m_TreeItemFlags.IsNull) Then
            treeProperties = m_TreeItemFlags
            evResult = IFunctionNotify.ftEvent.ftArgState
        End If

        If (evResult = IFunctionNotify.ftEvent.ftArgState) Then
            m_Group.SetArgProperties(dirProperties, treeProperties, True)
        End If

        Return evResult
    End Function

    Public Overrides Property DirectoryFlags() As PrivateFunctions.TDirectoryFlags
        Get
            ' Without an override, the getter reads a fresh copy from the group at the argument's
            ' user level on every call.
            If (Not m_DirectoryFlags.IsNull) Then Return m_DirectoryFlags.DirectoryFlags
            Dim dirProperties As New CArgProperties
            m_Group.GetArgProperties(dirProperties, Nothing, m_nUserLevel)
            Return dirProperties.DirectoryFlags
        End Get
        Set(ByVal Value As PrivateFunctions.TDirectoryFlags)
            Dim dirProperties As New CArgProperties

            m_Group.GetArgProperties(dirProperties, Nothing, m_nUserLevel)
            ' An override is stored only when the value differs from the group's. Writing the
            ' group's own value drops any earlier override.
            If (dirProperties.DirectoryFlags <> Value) Then m_DirectoryFlags = New CArgProperties(Value) Else m_DirectoryFlags = New CArgProperties
        End Set
    End Property

    Public Overrides ReadOnly Property ID() As String
        Get
            ' The ID joins the group name, the literal _DIRECTORY and the Item ID property with
            ' semicolons. For example, group Pumps with Item ID 7 gives Pumps;_DIRECTORY;7.
            Dim strItemID As String = m_Group.GetPropertyString("Item ID")

            Return String.Join(";", _
                New System.String() {m_Group.Name, "_DIRECTORY", strItemID})
        End Get
    End Property

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        Dim value As CProcessValue = m_Group.GetValueFromTypeKey(a_strToken, "_DIRECTORY")

        ' The result is compared by reference with the Empty instance; a missing value gives
        ' Nothing rather than an empty string.
        If (value Is CProcessValue.Empty) Then Return Nothing
        Return value.ToString()
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Group.Name
        End Get
    End Property

    Public Overrides Property TreeItemFlags() As PrivateFunctions.TTreeItemFlags
        Get
            If (Not m_TreeItemFlags.IsNull) Then Return m_TreeItemFlags.TreeItemFlags
            Dim treeProperties As New CArgProperties

            m_Group.GetArgProperties(Nothing, treeProperties, m_nUserLevel)
            Return treeProperties.TreeItemFlags
        End Get
        Set(ByVal Value As PrivateFunctions.TTreeItemFlags)
            Dim treeProperties As New CArgProperties

            m_Group.GetArgProperties(Nothing, treeProperties, m_nUserLevel)
            ' The whole TreeItemFlags value is compared, so a difference in any one of the four
            ' bits stores an override of all four.
            If (treeProperties.TreeItemFlags <> Value) Then m_TreeItemFlags = New CArgProperties(Value) Else m_TreeItemFlags = New CArgProperties
        End Set
    End Property
End Class
