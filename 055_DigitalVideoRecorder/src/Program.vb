''' <summary>
''' Starts the DVR window on its own, with the values the library manager would pass taken from the
''' program's settings (DigitalVideoRecorder.exe.config).
''' </summary>
Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New CDVRMultipleCaptureDevices(Nothing, My.Settings.CategoryID, My.Settings.DataPath, My.Settings.DatabasePath, My.Settings.IsLocalManager, My.Settings.ServerIP))
    End Sub
End Module
