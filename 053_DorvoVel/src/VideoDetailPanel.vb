' Shows a video's category, name and chapter, with each property reading and writing the text of
' its own label, and sets the panel heading when the panel loads.
Option Explicit On
Option Strict On
Friend Class VideoDetailPanel
    Friend Property VideoCategory() As String
        Get
            Return Me.lblVideoCate.Text
        End Get
        Set(ByVal value As String)
            Me.lblVideoCate.Text = value
        End Set
    End Property
    Friend Property VideoName() As String
        Get
            Return Me.lblVideoName.Text
        End Get
        Set(ByVal value As String)
            Me.lblVideoName.Text = value
        End Set
    End Property
    Friend Property VideoChapter() As String
        Get
            Return Me.lblVideoChapter.Text
        End Get
        Set(ByVal value As String)
            Me.lblVideoChapter.Text = value
        End Set
    End Property

    Private Sub VideoDetailPanel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Me.lblDetailTitle.Text = "Video Details"
            ' A Font's size cannot be changed in place, so a new Font is built at 8.25 that keeps
            ' the old family, style and unit.
            Me.lblDetailTitle.Font = New Font(Me.lblDetailTitle.Font.FontFamily.Name, 8.25, _
                Me.lblDetailTitle.Font.Style, Me.lblDetailTitle.Font.Unit)
        Catch ex As Exception
            ' A failure here is logged with this GUID tag instead of being thrown, so the Load
            ' handler still returns normally.
            CvLog.RecordMessage(ex, Nothing, "{603770A4-1823-4de6-81A8-879D16FDD38F}")
        End Try
    End Sub
End Class
