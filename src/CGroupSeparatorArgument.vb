' Presents a separator as an item of a group tree, with an optional per-argument override of its
' tree item flags. The override works the same way as for group parameter items, falling back to
' the group item's properties when none is stored.
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core

Public Class CGroupSeparatorArgument
    Inherits CSeparatorArgument

    Private m_GroupItem As CGroupItem = Nothing
    Private m_TreeItemFlags As New CArgProperties

    Public Sub New(ByVal aGroupItem As CGroupItem, ByVal aSeparator As CSeparator)
        MyBase.New(aSeparator)
        m_GroupItem = aGroupItem
    End Sub

    Public Overrides Function Detach() As IFunctionNotify.ftEvent
        Dim evResult As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        Dim treeProperties As CArgProperties = Nothing

        If (Not m_TreeItemFlags.IsNull) Then
            treeProperties = m_TreeItemFlags
            evResult = IFunctionNotify.ftEvent.ftArgState
        End If

        ' Called even without an override, in which case it passes Nothing. The event combines
        ' ftArgState with the base Detach result.
        m_GroupItem.SetArgProperties(treeProperties)
        Return (evResult Or MyBase.Detach())
    End Function

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ' Looks up the separator's value using the group item's Type as the type key. The Empty
        ' instance means no value and gives Nothing.
        Dim value As CProcessValue = m_Separator.GetValueFromTypeKey(a_strToken, m_GroupItem.Type)

        If (value Is CProcessValue.Empty) Then Return Nothing
        Return value.ToString()
    End Function

    Public Overrides  ReadOnly Property ID() As String
        Get
            ' Uses the same name;type;key layout as group parameter items, so IDs from both kinds
            ' of item share one format.
            Return String.Join(";", _
                new System.String()  {m_GroupItem.Name, m_GroupItem.Type, m_GroupItem.Key})
        End Get
    End Property

    Public Overrides  Property TreeItemFlags() As PrivateFunctions.TTreeItemFlags
        Get
            If (Not m_TreeItemFlags.IsNull) Then Return m_TreeItemFlags.TreeItemFlags
            Dim treeProperties As New CArgProperties
            m_GroupItem.GetArgProperties(treeProperties, m_nUserLevel)
            Return treeProperties.TreeItemFlags
        End Get
        Set(ByVal Value As PrivateFunctions.TTreeItemFlags)
            ' Compares against the group item's current tree flags at this user level. A differing
            ' value, even 0, stores a non-null override.
            Dim treeProperties As New CArgProperties

            m_GroupItem.GetArgProperties(treeProperties, m_nUserLevel)
            ' An override is stored only when the value differs from the group item's; an equal
            ' value drops any earlier override.
            If (treeProperties.TreeItemFlags <> Value) Then m_TreeItemFlags = New CArgProperties(Value) Else m_TreeItemFlags = New CArgProperties
        End Set
    End Property
End Class
