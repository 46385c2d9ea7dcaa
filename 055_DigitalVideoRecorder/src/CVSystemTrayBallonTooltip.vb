''' <summary>
''' The balloon icons of the library manager's tray icon (the host window passed as baseForm), which
''' the DVR names when it warns of low disk space.
''' </summary>
Public Class CVSystemTrayBallonTooltip
    Public Enum EBalloonIcon
        None = 0
        Info = 1
        Warning = 2
        [Error] = 3
    End Enum
End Class
