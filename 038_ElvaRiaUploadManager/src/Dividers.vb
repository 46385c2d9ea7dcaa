' The manager's own separator and button controls that its designer files place
' (HorizontalDivider, VerticalDivider, GlassButton).

''' <summary>
''' A thin separator: the designer gives it a BackgroundImage; without one it draws a single line
''' across (horizontal) or down (vertical) its client area.
''' </summary>
Public Class HorizontalDivider
    Inherits PictureBox

    Protected Overridable ReadOnly Property IsVertical As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal pe As PaintEventArgs)
        MyBase.OnPaint(pe)
        If Me.BackgroundImage Is Nothing Then
            Using pen As New Pen(SystemColors.ControlDark)
                If IsVertical Then
                    pe.Graphics.DrawLine(pen, Me.Width \ 2, 0, Me.Width \ 2, Me.Height)
                Else
                    pe.Graphics.DrawLine(pen, 0, Me.Height \ 2, Me.Width, Me.Height \ 2)
                End If
            End Using
        End If
    End Sub
End Class

Public Class VerticalDivider
    Inherits HorizontalDivider

    Protected Overrides ReadOnly Property IsVertical As Boolean
        Get
            Return True
        End Get
    End Property
End Class

''' <summary>
''' A flat push button whose face the designer colours through GlowColor (mouse hover),
''' InnerBorderColor and OuterBorderColor.
''' </summary>
Public Class GlassButton
    Inherits Button

    Public Property GlowColor As Color = Color.White
    Public Property InnerBorderColor As Color = Color.LightGray
    Public Property OuterBorderColor As Color = Color.Transparent

    Public Sub New()
        Me.FlatStyle = FlatStyle.Flat
    End Sub

    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        Me.FlatAppearance.BorderColor = If(OuterBorderColor.A = 0, InnerBorderColor, OuterBorderColor)
        Me.FlatAppearance.MouseOverBackColor = GlowColor
        MyBase.OnPaint(pevent)
    End Sub
End Class
