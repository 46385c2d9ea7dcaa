Imports ElvaRia.Components.CommonFolder

''' <summary>
''' The library manager that opens the DVR window (its baseForm) when the DVR runs on its own: the tray
''' icon the window writes its status and disk-space warnings to, and the shared folder it adds published
''' packages to.
''' </summary>
Public Class LibraryHost
    Public ReadOnly CVTrayIcon As New TrayIcon()

    ''' <summary>The DVR window Program.Main runs: the last one opened.</summary>
    Public Window As CDVRMultipleCaptureDevices

    ''' <summary>
    ''' Opens a new DVR window with the values Program.Main passes. The window calls it once it has closed
    ''' itself after new tuner settings or a new recording folder, and Program.Main then runs the new one.
    ''' </summary>
    Public Sub OpenDVRDelegate()
        Window = New CDVRMultipleCaptureDevices(Me, My.Settings.CategoryID, My.Settings.DataPath, My.Settings.DatabasePath, My.Settings.IsLocalManager, My.Settings.ServerIP)
    End Sub

    Public Sub AddCLK(ByVal folder As IFolder, ByVal clk As CLK)
        SharedFolderService.AddCLK(folder, clk)
    End Sub

    ''' <summary>The library manager's tray icon.</summary>
    Public Class TrayIcon
        Private ReadOnly _icon As New NotifyIcon() With {.Icon = SystemIcons.Application, .Visible = True}

        Public Property Text As String
            Get
                Return _icon.Text
            End Get
            Set(ByVal value As String)
                _icon.Text = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _icon.Visible
            End Get
            Set(ByVal value As Boolean)
                _icon.Visible = value
            End Set
        End Property

        Public Sub ShowBalloon(ByVal icon As CVSystemTrayBallonTooltip.EBalloonIcon, ByVal text As String, ByVal title As String)
            _icon.ShowBalloonTip(10000, title, text, CType(icon, ToolTipIcon))
        End Sub
    End Class
End Class
