''' <summary>
''' Read-only visibility, lock, read and write flags for a group item.
''' </summary>
Public Interface IGroupItemProperties
    ReadOnly Property IsVisible() As Boolean
    ReadOnly Property IsLocked() As Boolean
    ReadOnly Property IsReadable() As Boolean
    ReadOnly Property IsWriteable() As Boolean
End Interface
