''' <summary>
''' Exposes an integer progress value, with events raised on change and on disposal.
''' </summary>
Public Interface IProgressListener
	ReadOnly Property Value() As Integer
	Event Changed As EventHandler
	Event [Disposed] As EventHandler
End Interface
