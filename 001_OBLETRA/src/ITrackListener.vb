' A tracked item as TrackView shows it: progress value, start time, duration, status text and URI,
' with change, status and disposal events.
Partial Public Interface ITrackListener
	ReadOnly Property Value() As Integer

	ReadOnly Property StartTime() As DateTime
	ReadOnly Property Duration() As TimeSpan

	ReadOnly Property Status() As String
	ReadOnly Property Uri() As String

	Event Changed As EventHandler
	Event [Disposed] As EventHandler
	Event StatusChanged As EventHandler
End Interface
