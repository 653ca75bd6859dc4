' Looks up a parameter, separator, view properties or separated items, each by string key.
Imports ICS.Libraries.Core
Public Interface IGroupItemAccessor
    Function GetParameter(ByVal astrKey As String) As CParameter

    Function GetSeparator(ByVal astrKey As String) As CSeparator
    Function GetViewProperties(ByVal astrKey As String) As IGroupItemProperties
    Function GetSeparatedItems(ByVal astrKey As String) As CGroupItem()

End Interface
