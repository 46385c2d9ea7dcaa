<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConversionQueuePanelWithSummary
    Inherits ContentPanel

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConversionQueuePanelWithSummary))
        Me.linklabelKnowledgeBase = New System.Windows.Forms.LinkLabel
        Me.pnlRecordProcessState = New ElvaRia.Upload.Manager.ProcessingRecordStatePanel
        Me.pnlQueueDisplayOptions = New ElvaRia.Upload.Manager.QueueDisplayOptionPanel
        Me.lblSep01 = New ElvaRia.Upload.Manager.HorizontalDivider
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'linklabelKnowledgeBase
        '
        Me.linklabelKnowledgeBase.AutoSize = True
        Me.linklabelKnowledgeBase.LinkArea = New System.Windows.Forms.LinkArea(89, 30)
        Me.linklabelKnowledgeBase.Location = New System.Drawing.Point(3, 436)
        Me.linklabelKnowledgeBase.Name = "linklabelKnowledgeBase"
        Me.linklabelKnowledgeBase.Size = New System.Drawing.Size(681, 17)
        Me.linklabelKnowledgeBase.TabIndex = 9
        Me.linklabelKnowledgeBase.TabStop = True
        Me.linklabelKnowledgeBase.Text = "If the 'Queued for upload' status does not change in the next 24 hours, please vi" & _
            "sit our Knowledge Base article (PB008) to troubleshoot."
        Me.linklabelKnowledgeBase.UseCompatibleTextRendering = True
        '
        'pnlRecordProcessState
        '
        Me.pnlRecordProcessState.BackColor = System.Drawing.Color.Transparent
        Me.pnlRecordProcessState.Location = New System.Drawing.Point(3, 50)
        Me.pnlRecordProcessState.Name = "pnlRecordProcessState"
        Me.pnlRecordProcessState.Services = Nothing
        Me.pnlRecordProcessState.Size = New System.Drawing.Size(785, 383)
        Me.pnlRecordProcessState.TabIndex = 0
        '
        'pnlQueueDisplayOptions
        '
        Me.pnlQueueDisplayOptions.BackColor = System.Drawing.Color.Transparent
        Me.pnlQueueDisplayOptions.Location = New System.Drawing.Point(3, 23)
        Me.pnlQueueDisplayOptions.Name = "pnlQueueDisplayOptions"
        Me.pnlQueueDisplayOptions.SelectedOption = ElvaRia.Upload.Manager.QueueDisplayOptions.Upload
        Me.pnlQueueDisplayOptions.Services = Nothing
        Me.pnlQueueDisplayOptions.Size = New System.Drawing.Size(143, 21)
        Me.pnlQueueDisplayOptions.TabIndex = 6
        '
        'lblSep01
        '
        Me.lblSep01.BackgroundImage = CType(resources.GetObject("lblSep01.BackgroundImage"), System.Drawing.Image)
        Me.lblSep01.Location = New System.Drawing.Point(3, 5)
        Me.lblSep01.Name = "lblSep01"
        Me.lblSep01.Size = New System.Drawing.Size(785, 2)
        Me.lblSep01.TabIndex = 5
        Me.lblSep01.TabStop = False
        '
        'ConversionQueuePanelWithSummary
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.linklabelKnowledgeBase)
        Me.Controls.Add(Me.pnlRecordProcessState)
        Me.Controls.Add(Me.pnlQueueDisplayOptions)
        Me.Controls.Add(Me.lblSep01)
        Me.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Name = "ConversionQueuePanelWithSummary"
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents pnlRecordProcessState As ProcessingRecordStatePanel
    Private WithEvents lblSep01 As HorizontalDivider
    Private WithEvents pnlQueueDisplayOptions As QueueDisplayOptionPanel
    Friend WithEvents linklabelKnowledgeBase As System.Windows.Forms.LinkLabel
End Class
