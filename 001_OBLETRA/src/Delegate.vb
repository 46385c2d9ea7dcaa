' Delegate types for service status, recording events, and asynchronous calls returning success or
' a time server sync state.
Option Strict On
Imports OBLETRA.Utility

Public Delegate Sub Cloud247ServicesStatusEvent()
Public Delegate Sub RecordEvent(ByVal type As RecordingEvents)

Namespace Utility
Public Delegate Function CV247AsyncDelegate() As Boolean
Public Delegate Function CV247SyncWithTimeServerAsyncDelegate(ByVal tunerInstance As Integer) As TimeServerSyncStates
End Namespace
