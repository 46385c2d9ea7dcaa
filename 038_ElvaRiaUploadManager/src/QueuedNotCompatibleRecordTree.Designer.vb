<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QueuedNotCompatibleRecordTree
    Inherits ContentPanel

    'UserControl1 overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container
        Me.tvLibrary = New System.Windows.Forms.TreeView
        Me.tipMgr = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmSyncSettings = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miBrowseVideo = New System.Windows.Forms.ToolStripMenuItem
        Me.sepBrowse = New System.Windows.Forms.ToolStripSeparator
        Me.miReupload = New System.Windows.Forms.ToolStripMenuItem
        Me.miReuploadManually = New System.Windows.Forms.ToolStripMenuItem
        Me.sepReupload = New System.Windows.Forms.ToolStripSeparator
        Me.miRemoveFromUploadQueue = New System.Windows.Forms.ToolStripMenuItem
        Me.miBrowseChapter = New System.Windows.Forms.ToolStripMenuItem
        Me.cmSyncSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'tvLibrary
        '
        Me.tvLibrary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tvLibrary.Location = New System.Drawing.Point(0, 0)
        Me.tvLibrary.Name = "tvLibrary"
        Me.tvLibrary.Size = New System.Drawing.Size(260, 452)
        Me.tvLibrary.TabIndex = 4
        '
        'cmSyncSettings
        '
        Me.cmSyncSettings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miBrowseVideo, Me.miBrowseChapter, Me.sepBrowse, Me.miReupload, Me.miReuploadManually, Me.sepReupload, Me.miRemoveFromUploadQueue})
        Me.cmSyncSettings.Name = "cmSyncSettings"
        Me.cmSyncSettings.Size = New System.Drawing.Size(223, 148)
        '
        'miBrowseVideo
        '
        Me.miBrowseVideo.Name = "miBrowseVideo"
        Me.miBrowseVideo.Size = New System.Drawing.Size(222, 22)
        Me.miBrowseVideo.Text = "Browse video in library"
        '
        'sepBrowse
        '
        Me.sepBrowse.Name = "sepBrowse"
        Me.sepBrowse.Size = New System.Drawing.Size(219, 6)
        '
        'miReupload
        '
        Me.miReupload.Name = "miReupload"
        Me.miReupload.Size = New System.Drawing.Size(222, 22)
        Me.miReupload.Text = "Re-upload"
        '
        'miReuploadManually
        '
        Me.miReuploadManually.Name = "miReuploadManually"
        Me.miReuploadManually.Size = New System.Drawing.Size(222, 22)
        Me.miReuploadManually.Text = "Re-upload manually..."
        '
        'sepReupload
        '
        Me.sepReupload.Name = "sepReupload"
        Me.sepReupload.Size = New System.Drawing.Size(219, 6)
        '
        'miRemoveFromUploadQueue
        '
        Me.miRemoveFromUploadQueue.Name = "miRemoveFromUploadQueue"
        Me.miRemoveFromUploadQueue.Size = New System.Drawing.Size(222, 22)
        Me.miRemoveFromUploadQueue.Text = "Remove from upload queue"
        '
        'miBrowseChapter
        '
        Me.miBrowseChapter.Name = "miBrowseChapter"
        Me.miBrowseChapter.Size = New System.Drawing.Size(222, 22)
        Me.miBrowseChapter.Text = "Browse chapter in library"
        '
        'QueuedNotCompatibleRecordTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tvLibrary)
        Me.Name = "QueuedNotCompatibleRecordTree"
        Me.Size = New System.Drawing.Size(260, 452)
        Me.cmSyncSettings.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents tvLibrary As System.Windows.Forms.TreeView
    Private WithEvents tipMgr As System.Windows.Forms.ToolTip
    Private WithEvents cmSyncSettings As System.Windows.Forms.ContextMenuStrip
    Private WithEvents miReupload As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miReuploadManually As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents sepReupload As System.Windows.Forms.ToolStripSeparator
    Private WithEvents miRemoveFromUploadQueue As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miBrowseVideo As ToolStripMenuItem
    Private WithEvents sepBrowse As ToolStripSeparator
    Private WithEvents miBrowseChapter As System.Windows.Forms.ToolStripMenuItem

End Class
