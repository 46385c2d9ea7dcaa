' Shows a borderless, topmost splash form centered on screen, sized by the caller and filled by
' one label with a centered white message. UpdateMessage replaces the label text through a shared
' utility instance and then sleeps the calling thread, so each message stays up at least that
' long. Closing the form hands it to the same utility for a fade-out.
Imports System.Drawing.Drawing2D
Imports ElvaRia.CvControls
Public Class CVBasicLoadScreen : Inherits System.Windows.Forms.Form

    Public Sub New(ByVal txt As String, ByVal w As Integer, ByVal h As Integer)
        Me.Height = h
        Me.Width = w
        Me.gl = New GradientLabel()
        gl.Size = New Size(w, h)
        gl.Text = txt
        gl.Font = New Font("Segoe UI", 10, FontStyle.Regular, GraphicsUnit.Point, 0)
        gl.ForeColor = Color.White
        gl.Location = New Point(0, 0)
        gl.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(gl)

        Me.Refresh()
        Me.TopMost = True
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
 
    End Sub


    Public Sub UpdateMessage(ByVal msg As String, Optional ByVal displayTimeMilliSeconds As Integer = 100)
        OBLETRA.Utility.CV247Utility.Instance().UpdateComponentText(Me.gl, msg)
        System.Threading.Thread.Sleep(displayTimeMilliSeconds)
    End Sub

    Private Sub CVBasicLoadScreen_Closing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        OBLETRA.Utility.CV247Utility.Instance().UpdateComponentOpacityFadeOut(Me)
    End Sub
End Class
