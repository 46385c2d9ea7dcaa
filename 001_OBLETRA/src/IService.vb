''' <summary>
''' Service lifecycle: initialize, uninitialize, start with optional arguments, end, pause,
''' continue.
''' </summary>
Public Interface IService
	Sub Initialize()
	Sub Uninitialize()

	Sub OnStart(Optional ByVal args As String() = Nothing)
	Sub OnEnd()
	Sub OnPause()
	Sub OnContinue()
End Interface
