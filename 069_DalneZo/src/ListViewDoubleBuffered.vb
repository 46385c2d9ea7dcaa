''' <summary>
''' A ListView drawn double buffered, so the download queue does not flicker while its progress
''' and rate columns change several times a second.
''' </summary>
Public Class ListViewDoubleBuffered
    Inherits ListView

    Public Sub New()
        Me.DoubleBuffered = True
    End Sub
End Class
