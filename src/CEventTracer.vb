' Abstract base for event tracers; it implements IEventLog and adds only a public parameterless
' constructor.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog

Public MustInherit Class CEventTracer
    Implements IEventLog

    Public Sub New()
    End Sub
End Class
