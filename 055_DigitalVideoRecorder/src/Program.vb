''' <summary>
''' Starts the DVR window on its own, with the values the library manager would pass taken from the
''' program's settings (DigitalVideoRecorder.exe.config), and the library manager's tray icon and shared folder.
''' </summary>
Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New CDVRMultipleCaptureDevices(New LibraryHost(), My.Settings.CategoryID, My.Settings.DataPath, My.Settings.DatabasePath, My.Settings.IsLocalManager, My.Settings.ServerIP))
    End Sub
End Module
