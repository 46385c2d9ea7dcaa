' Registers the queue display options panel as the IQueueFilter service, then runs the base
' content loading. When the ShowQueueFilter setting is off, it hides that panel and stretches the
' process-state panel upward into the freed space. A link click opens the knowledge-base address.
Imports System.Windows.Forms

Friend Class ConversionQueuePanelWithSummary
    Inherits ContentPanel

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Overrides Sub LoadContent()
        ' The service is added before MyBase.LoadContent runs, so it is already registered while
        ' the base class loads content.
        DirectCast(Me.Services, System.ComponentModel.Design.ServiceContainer).AddService(GetType(IQueueFilter), Me.pnlQueueDisplayOptions)
        Me.ConfigureQueueFilterOptions()
        MyBase.LoadContent()
    End Sub

    Private Sub ConfigureQueueFilterOptions()
        Try
            If Not My.Settings.ShowQueueFilter Then
                Me.pnlQueueDisplayOptions.Enabled = False
                Me.pnlQueueDisplayOptions.Visible = False

                ' Height grows by the gap between the two tops before Top moves, so the bottom
                ' edge stays put: for example, tops 10 and 50 with height 100 become top 10 and
                ' height 140.
                Me.pnlRecordProcessState.Height = Me.pnlRecordProcessState.Height + (Me.pnlRecordProcessState.Top - Me.pnlQueueDisplayOptions.Top)
                Me.pnlRecordProcessState.Top = Me.pnlQueueDisplayOptions.Top
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
        End Try
    End Sub

    Private Sub linklabelKnowledgeBase_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linklabelKnowledgeBase.LinkClicked
        System.Diagnostics.Process.Start(SharedProperties.KnowledgeBaseUrl)
    End Sub

End Class
