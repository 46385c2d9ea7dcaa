Partial Friend Class SummaryPanel

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lblSyncStatusTitle.ForeColor = UiCss.TitleFontColor
    End Sub

    Private Sub linklabelKnowledgeBase_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linklabelKnowledgeBase.LinkClicked
        ' Opens the URL with the shell's default handler, normally the web browser.
        System.Diagnostics.Process.Start(SharedProperties.KnowledgeBaseUrl)
    End Sub
End Class
