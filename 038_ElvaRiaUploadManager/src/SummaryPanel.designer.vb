<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SummaryPanel
    Inherits ContentPanel

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SummaryPanel))
        Me.linklabelKnowledgeBase = New System.Windows.Forms.LinkLabel
        Me.lblSyncStatusTitle = New System.Windows.Forms.Label
        Me.lblSep02 = New ElvaRia.Upload.Manager.HorizontalDivider
        Me.lblSep01 = New ElvaRia.Upload.Manager.HorizontalDivider
        Me.pnlRecordState = New ElvaRia.Upload.Manager.SyncRecordStatePanel
        Me.pnlVideoSync = New ElvaRia.Upload.Manager.ElvaRiaOnlineLoginPanel
        Me.pnlServiceState = New ElvaRia.Upload.Manager.ServiceStatePanel
        CType(Me.lblSep02, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'linklabelKnowledgeBase
        '
        Me.linklabelKnowledgeBase.AutoSize = True
        Me.linklabelKnowledgeBase.LinkArea = New System.Windows.Forms.LinkArea(91, 30)
        Me.linklabelKnowledgeBase.Location = New System.Drawing.Point(3, 436)
        Me.linklabelKnowledgeBase.Name = "linklabelKnowledgeBase"
        Me.linklabelKnowledgeBase.Size = New System.Drawing.Size(689, 17)
        Me.linklabelKnowledgeBase.TabIndex = 9
        Me.linklabelKnowledgeBase.TabStop = True
        Me.linklabelKnowledgeBase.Text = "If the 'Videos queued for upload' does not progress in the next 24 hours, please " & _
            "visit our Knowledge Base article (PB008) to troubleshoot."
        Me.linklabelKnowledgeBase.UseCompatibleTextRendering = True
        '
        'lblSyncStatusTitle
        '
        Me.lblSyncStatusTitle.AutoSize = True
        Me.lblSyncStatusTitle.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSyncStatusTitle.ForeColor = System.Drawing.Color.DimGray
        Me.lblSyncStatusTitle.Location = New System.Drawing.Point(3, 102)
        Me.lblSyncStatusTitle.Name = "lblSyncStatusTitle"
        Me.lblSyncStatusTitle.Size = New System.Drawing.Size(164, 18)
        Me.lblSyncStatusTitle.TabIndex = 6
        Me.lblSyncStatusTitle.Text = "Recently uploaded:"
        '
        'lblSep02
        '
        Me.lblSep02.BackgroundImage = CType(resources.GetObject("lblSep02.BackgroundImage"), System.Drawing.Image)
        Me.lblSep02.Location = New System.Drawing.Point(3, 89)
        Me.lblSep02.Name = "lblSep02"
        Me.lblSep02.Size = New System.Drawing.Size(785, 2)
        Me.lblSep02.TabIndex = 5
        Me.lblSep02.TabStop = False
        '
        'lblSep01
        '
        Me.lblSep01.BackgroundImage = CType(resources.GetObject("lblSep01.BackgroundImage"), System.Drawing.Image)
        Me.lblSep01.Location = New System.Drawing.Point(3, 5)
        Me.lblSep01.Name = "lblSep01"
        Me.lblSep01.Size = New System.Drawing.Size(785, 2)
        Me.lblSep01.TabIndex = 4
        Me.lblSep01.TabStop = False
        '
        'pnlRecordState
        '
        Me.pnlRecordState.BackColor = System.Drawing.Color.Transparent
        Me.pnlRecordState.Location = New System.Drawing.Point(3, 123)
        Me.pnlRecordState.Name = "pnlRecordState"
        Me.pnlRecordState.Services = Nothing
        Me.pnlRecordState.Size = New System.Drawing.Size(785, 310)
        Me.pnlRecordState.TabIndex = 2
        '
        'pnlVideoSync
        '
        Me.pnlVideoSync.BackColor = System.Drawing.Color.Transparent
        Me.pnlVideoSync.Location = New System.Drawing.Point(3, 20)
        Me.pnlVideoSync.Name = "pnlVideoSync"
        Me.pnlVideoSync.NumberOfVideosInLibrary = 0
        Me.pnlVideoSync.NumberOfVideosQueued = 0
        Me.pnlVideoSync.NumberOfVideosQueuedNotCompatibleForUpload = 0
        Me.pnlVideoSync.NumberOfVideosSync = 0
        Me.pnlVideoSync.Services = Nothing
        Me.pnlVideoSync.Size = New System.Drawing.Size(785, 66)
        Me.pnlVideoSync.TabIndex = 0
        '
        'pnlServiceState
        '
        Me.pnlServiceState.BackColor = System.Drawing.Color.Transparent
        Me.pnlServiceState.Location = New System.Drawing.Point(190, 97)
        Me.pnlServiceState.Name = "pnlServiceState"
        Me.pnlServiceState.Services = Nothing
        Me.pnlServiceState.Size = New System.Drawing.Size(598, 32)
        Me.pnlServiceState.TabIndex = 1
        '
        'SummaryPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.linklabelKnowledgeBase)
        Me.Controls.Add(Me.lblSep02)
        Me.Controls.Add(Me.lblSep01)
        Me.Controls.Add(Me.pnlRecordState)
        Me.Controls.Add(Me.pnlVideoSync)
        Me.Controls.Add(Me.lblSyncStatusTitle)
        Me.Controls.Add(Me.pnlServiceState)
        Me.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Name = "SummaryPanel"
        CType(Me.lblSep02, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents pnlVideoSync As ElvaRiaOnlineLoginPanel
    Private WithEvents pnlServiceState As ServiceStatePanel
    Private WithEvents pnlRecordState As SyncRecordStatePanel
    Private WithEvents lblSep01 As HorizontalDivider
    Private WithEvents lblSep02 As HorizontalDivider
    Private WithEvents lblSyncStatusTitle As System.Windows.Forms.Label
    Friend WithEvents linklabelKnowledgeBase As System.Windows.Forms.LinkLabel

End Class
