''' <summary>
''' Hooks the pnlPlayer control's SizeChanged and Paint events to empty handlers, so its default
''' resizing and drawing stay unchanged.
''' </summary>
Public Class PlayerControlPanel

    Private Sub pnlPlayer_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlPlayer.SizeChanged

    End Sub

    Private Sub pnlPlayer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlPlayer.Paint

    End Sub
End Class
