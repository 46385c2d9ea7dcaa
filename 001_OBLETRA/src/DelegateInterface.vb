' Delegate signatures for EPG end and resend notifications, pipe messages, and a time service exit
' that carries an exit code and a message.
Option Strict On

Public Delegate Sub EPGEndEvent(ByVal epgData As CaptureAndConvert.Graphs.EPG, ByVal scheduleRecordingStopTime As Date, ByVal forceToReport As Boolean)
Public Delegate Sub EPGResendEvent(ByVal epgRequeue As Utility.XmlEPGRequeue.QItem)

Namespace Utility
Public Delegate Sub DelegateMessage(ByVal pmea As PipeMessageEventArgs)
Public Delegate Sub WindowsTimeServiceExitEvent(ByVal exitCode As Integer, ByVal msg As String)
End Namespace
