''' <summary>
''' Enables or disables a view property named by string.
''' </summary>
Public Interface IViewProperty
    Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
End Interface
