' Extends ICommunication with two events. One carries a size for creating an event stream, and one
' fires on disconnect with a GUI-notify flag.
Imports ICS.Libraries.Core
Imports ICS.Libraries.TrovisCore
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.TrovisSystem
Imports ICS.Libraries.IO

Imports MIDETRA.DTM.PrivateFunctions

Public Interface ICommunicationRemote
    Inherits MIDETRA.DTM.PrivateFunctions.ICommunication

    Event CreateEventStream(ByVal nSize As Integer)
    Event OnDisconnect(ByVal bNotifyGUI As Boolean)

End Interface
