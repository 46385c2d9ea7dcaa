''' <summary>
''' Starts the DVR window on its own, with the values the library manager would pass taken from the
''' program's settings (DigitalVideoRecorder.exe.config), and the library manager's tray icon and shared folder.
''' </summary>
Module Program
    Sub Main()
        Application.EnableVisualStyles()
        Dim host As New LibraryHost()
        host.OpenDVRDelegate()
        ' A window that closes itself to take new settings opens the next one through the host.
        Do Until host.Window.IsDisposed
            Application.Run(host.Window)
        Loop
    End Sub
End Module
