' Contract for getting a CTrovisDependParser through Create and handing one back through
' Completed.
Imports ICS.Libraries.TrovisCore
Public Interface IDependParseProvider
    Function Create() As CTrovisDependParser
    Sub Completed(ByVal aParser As CTrovisDependParser)
End Interface
