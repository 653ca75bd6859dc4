''' <summary>
''' Read-only visibility and lock state of a group item.
''' </summary>
Public Interface IGroupItemProperties
    ReadOnly Property IsVisible() As Boolean
    ReadOnly Property IsLocked() As Boolean
End Interface
