' A Panel that repaints its whole surface when resized and draws through an off-screen buffer to
' reduce flicker.
Imports System.Windows.Forms.Design

Imports System.Windows.Forms

Public Class DoubleBufferedPanel
    Inherits Panel

    Public Sub New()
        ' Resizing invalidates the entire client area, not just the newly exposed part, so
        ' size-dependent drawing is redone.
        ResizeRedraw = True
        Me.DoubleBuffered = True
    End Sub
End Class
