<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QueuedNotCompatibleRecordList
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
        Me.components = New System.ComponentModel.Container()
        Me.lvLibrary = New System.Windows.Forms.ListView()
        Me.colIcon = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colTitle = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDescription = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.tipMgr = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmSyncSettings = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miBrowseVideo = New System.Windows.Forms.ToolStripMenuItem()
        Me.miBrowseChapter = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepBrowse = New System.Windows.Forms.ToolStripSeparator()
        Me.miReupload = New System.Windows.Forms.ToolStripMenuItem()
        Me.miReuploadManually = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepReupload = New System.Windows.Forms.ToolStripSeparator()
        Me.miRemoveFromUploadQueue = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmSyncSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvLibrary
        '
        Me.lvLibrary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lvLibrary.BackColor = System.Drawing.Color.White
        Me.lvLibrary.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colIcon, Me.colTitle, Me.colDescription})
        Me.lvLibrary.FullRowSelect = True
        Me.lvLibrary.Location = New System.Drawing.Point(0, 0)
        Me.lvLibrary.Name = "lvLibrary"
        Me.lvLibrary.Size = New System.Drawing.Size(791, 452)
        Me.lvLibrary.TabIndex = 0
        Me.lvLibrary.UseCompatibleStateImageBehavior = False
        Me.lvLibrary.View = System.Windows.Forms.View.Details
        '
        'colIcon
        '
        Me.colIcon.Text = ""
        '
        'colTitle
        '
        Me.colTitle.Text = "Title"
        Me.colTitle.Width = 213
        '
        'colDescription
        '
        Me.colDescription.Text = "Description"
        Me.colDescription.Width = 348
        '
        'cmSyncSettings
        '
        Me.cmSyncSettings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miBrowseVideo, Me.miBrowseChapter, Me.sepBrowse, Me.miReupload, Me.miReuploadManually, Me.sepReupload, Me.miRemoveFromUploadQueue})
        Me.cmSyncSettings.Name = "cmSyncSettings"
        Me.cmSyncSettings.Size = New System.Drawing.Size(223, 126)
        '
        'miBrowseVideo
        '
        Me.miBrowseVideo.Name = "miBrowseVideo"
        Me.miBrowseVideo.Size = New System.Drawing.Size(222, 22)
        Me.miBrowseVideo.Text = "Browse video in library"
        '
        'miBrowseChapter
        '
        Me.miBrowseChapter.Name = "miBrowseChapter"
        Me.miBrowseChapter.Size = New System.Drawing.Size(222, 22)
        Me.miBrowseChapter.Text = "Browse chapter in library"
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
        'QueuedNotCompatibleRecordList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lvLibrary)
        Me.Name = "QueuedNotCompatibleRecordList"
        Me.cmSyncSettings.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents lvLibrary As System.Windows.Forms.ListView
    Private WithEvents colIcon As System.Windows.Forms.ColumnHeader
    Private WithEvents colTitle As System.Windows.Forms.ColumnHeader
    Private WithEvents colDescription As System.Windows.Forms.ColumnHeader
    Private WithEvents tipMgr As System.Windows.Forms.ToolTip
    Private WithEvents cmSyncSettings As System.Windows.Forms.ContextMenuStrip
    Private WithEvents miReupload As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miReuploadManually As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents sepReupload As System.Windows.Forms.ToolStripSeparator
    Private WithEvents miRemoveFromUploadQueue As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miBrowseVideo As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents sepBrowse As System.Windows.Forms.ToolStripSeparator
    Private WithEvents miBrowseChapter As System.Windows.Forms.ToolStripMenuItem
End Class
