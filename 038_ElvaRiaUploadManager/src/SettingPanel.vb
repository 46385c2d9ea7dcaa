''' <summary>
''' Shows or hides the user-login sub-panel to match UiCss.EnableChangeUserLogin each time this
''' panel's visibility changes.
''' </summary>
Friend Class SettingPanel
    Inherits ContentPanel

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub SettingPanel_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
        If UiCss.EnableChangeUserLogin <> Me.pnlUserLogin.Visible Then
            Me.pnlUserLogin.Visible = UiCss.EnableChangeUserLogin
        End If
    End Sub
End Class
