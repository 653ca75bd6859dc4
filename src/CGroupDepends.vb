''' <summary>
''' A group ("&amp;T" of a directory row). As a function argument it hands the group to the
''' function; as a view property it switches the group's properties.
''' </summary>
Public Class CGroupDepend
    Inherits CDependFuncArg
    Implements IViewProperty

    Private m_Group As CGroup = Nothing

    Public Sub New(ByVal aGroup As CGroup)
        m_Group = aGroup
    End Sub

    Public Overrides ReadOnly Property FuncArgument() As IFunctionArgumentEx
        Get
            Return New CGroupArgument(m_Group)
        End Get
    End Property

    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
        m_Group.SetEnabled(astrProperty, abValue)
    End Sub
End Class

''' <summary>
''' An item of a group ("&amp;T" of an item row): base of the parameter and separator items.
''' </summary>
Public MustInherit Class CGroupItemDepend
    Inherits CDependFuncArg
    Implements IViewProperty

    Protected m_GroupItem As CGroupItem = Nothing

    Protected Sub New(ByVal aGroupItem As CGroupItem)
        m_GroupItem = aGroupItem
    End Sub

    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
        m_GroupItem.SetEnabled(astrProperty, abValue)
    End Sub
End Class

''' <summary>
''' A parameter item of a group. Valid only when the group knows a parameter under the item's key.
''' </summary>
Public Class CGroupParamDepend
    Inherits CGroupItemDepend

    Private m_Parameter As CParameter = Nothing

    Public Sub New(ByVal aGroupItem As CGroupItem)
        MyBase.New(aGroupItem)
        m_Parameter = aGroupItem.Accessor.GetParameter(aGroupItem.Key)
    End Sub

    Public Overrides ReadOnly Property IsValidArgument() As Boolean
        Get
            Return m_Parameter IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property FuncArgument() As IFunctionArgumentEx
        Get
            Return New CGroupParamArgument(m_GroupItem, m_Parameter)
        End Get
    End Property

    Public Overrides ReadOnly Property Parameters() As CParameter()
        Get
            Return New CParameter() {m_Parameter}
        End Get
    End Property
End Class

''' <summary>
''' A separator item of a group. Valid only when the group knows a separator under the item's key.
''' </summary>
Public Class CGroupSeparatorDepend
    Inherits CGroupItemDepend

    Private m_Separator As CSeparator = Nothing

    Public Sub New(ByVal aGroupItem As CGroupItem)
        MyBase.New(aGroupItem)
        m_Separator = aGroupItem.Accessor.GetSeparator(aGroupItem.Key)
    End Sub

    Public Overrides ReadOnly Property IsValidArgument() As Boolean
        Get
            Return m_Separator IsNot Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property FuncArgument() As IFunctionArgumentEx
        Get
            Return New CGroupSeparatorArgument(m_GroupItem, m_Separator)
        End Get
    End Property
End Class
