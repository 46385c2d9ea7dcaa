Imports System.Drawing.Drawing2D

''' <summary>
''' A link label on the same linear gradient as ElvaRia.CvControls.GradientLabel, so a link can sit
''' on a gradient header (the channel list's Refresh link) without a seam.
''' </summary>
Public Class GradientLinkLabel
    Inherits LinkLabel

    Public Property BeginColor As Color = Color.DodgerBlue
    Public Property EndColor As Color = Color.DarkBlue
    Public Property LinearGradientMode As LinearGradientMode = LinearGradientMode.Vertical

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        MyBase.OnPaintBackground(e)
        If ClientRectangle.Width <= 0 OrElse ClientRectangle.Height <= 0 Then Return
        Using brush As New LinearGradientBrush(Rectangle.Inflate(ClientRectangle, 1, 1), BeginColor, EndColor, LinearGradientMode)
            e.Graphics.FillRectangle(brush, ClientRectangle)
        End Using
    End Sub
End Class
