Partial Class TrackListView
    Inherits System.Windows.Forms.ListView

    Private Sub InitializeComponent()
        MyBase.FullRowSelect = True
        MyBase.MultiSelect = False
    End Sub

End Class
