''' <summary>
''' A flat button with a one-pixel border: BorderColor when set, else FocusedBorderColor while focused and
''' DefaultBorderColor otherwise, drawn in BorderStyle.
''' </summary>
Public Class CV247Button
    Inherits Button

    Public Property BorderColor As Color = Color.Empty
    Public Property DefaultBorderColor As Color = Color.FromArgb(215, 215, 215)
    Public Property FocusedBorderColor As Color = Color.FromArgb(151, 151, 151)
    Public Property BorderStyle As ButtonBorderStyle = ButtonBorderStyle.Solid

    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        MyBase.OnPaint(pevent)
        If BorderStyle = ButtonBorderStyle.None Then Exit Sub
        Dim color As Color = If(Not BorderColor.IsEmpty, BorderColor, If(Focused, FocusedBorderColor, DefaultBorderColor))
        ControlPaint.DrawBorder(pevent.Graphics, ClientRectangle, color, BorderStyle)
    End Sub
End Class
