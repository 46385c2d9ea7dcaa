' Builds the outline of a rounded rectangle as a GraphicsPath, going clockwise from the top edge
' and alternating each straight side with a quarter-circle corner arc; the caller owns the
' returned path and must dispose it.
Imports System.Drawing.Drawing2D
Imports System.Drawing

Namespace Controls

    Public Class GraphicsHelper

        Public Shared Function CreateRoundedRectPath(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
            Dim result As New GraphicsPath

            ' Shrinks the radius until two corners fit along each side, checking height first and
            ' then width; e.g. a 30 by 10 rectangle with radius 8 gets radius 10 \ 2 = 5.
            If rect.Height < radius * 2 Then
                radius = rect.Height \ 2
            End If
            If rect.Width < radius * 2 Then
                radius = rect.Width \ 2
            End If

            Dim d As Integer = radius * 2

            result.AddLine(rect.Left + radius, rect.Top, rect.Right - radius, rect.Top)

            ' With radius 0 every arc is skipped, and the four lines meet at square corners.
            If radius > 0 Then
                ' Angles are in degrees clockwise from the positive x-axis, so 270 starts at the
                ' top and each 90-degree sweep turns one corner.
                result.AddArc(rect.Right - d, rect.Top, d, d, 270, 90)
            End If

            result.AddLine(rect.Right, rect.Top + radius, rect.Right, rect.Bottom - radius)

            If radius > 0 Then
                result.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
            End If

            result.AddLine(rect.Right - radius, rect.Bottom, rect.Left + radius, rect.Bottom)

            If radius > 0 Then
                result.AddArc(rect.Left, rect.Bottom - d, d, d, 90, 90)
            End If

            result.AddLine(rect.Left, rect.Bottom - radius, rect.Left, rect.Top + radius)

            If radius > 0 Then
                result.AddArc(rect.Left, rect.Top, d, d, 180, 90)
            End If

            Return result
        End Function
    End Class

End Namespace
