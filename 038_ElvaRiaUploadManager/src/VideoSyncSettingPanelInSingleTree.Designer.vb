<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VideoSyncSettingPanelInSingleTree
    Inherits ElvaRia.Upload.Manager.ContentPanel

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
        Me.pnlUploadStatusLegend = New System.Windows.Forms.Panel()
        Me.lblLegendTitle = New System.Windows.Forms.Label()
        Me.lblLegendAll = New ElvaRia.Upload.Manager.FileUploadStatusLegend()
        Me.lblLegendSome = New ElvaRia.Upload.Manager.FileUploadStatusLegend()
        Me.lblLegendNone = New ElvaRia.Upload.Manager.FileUploadStatusLegend()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.tvLibraryContent = New ElvaRia.Upload.Manager.LibrarySyncTree.LibraryTreeView()
        Me.pnlUploadStatusLegend.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlUploadStatusLegend
        '
        Me.pnlUploadStatusLegend.BackColor = System.Drawing.Color.White
        Me.pnlUploadStatusLegend.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlUploadStatusLegend.Controls.Add(Me.lblLegendTitle)
        Me.pnlUploadStatusLegend.Controls.Add(Me.lblLegendAll)
        Me.pnlUploadStatusLegend.Controls.Add(Me.lblLegendSome)
        Me.pnlUploadStatusLegend.Controls.Add(Me.lblLegendNone)
        Me.pnlUploadStatusLegend.Location = New System.Drawing.Point(575, 330)
        Me.pnlUploadStatusLegend.Name = "pnlUploadStatusLegend"
        Me.pnlUploadStatusLegend.Size = New System.Drawing.Size(203, 56)
        Me.pnlUploadStatusLegend.TabIndex = 10
        '
        'lblLegendTitle
        '
        Me.lblLegendTitle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLegendTitle.AutoSize = True
        Me.lblLegendTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lblLegendTitle.Location = New System.Drawing.Point(10, 8)
        Me.lblLegendTitle.Name = "lblLegendTitle"
        Me.lblLegendTitle.Size = New System.Drawing.Size(111, 13)
        Me.lblLegendTitle.TabIndex = 5
        Me.lblLegendTitle.Text = "File Upload Status"
        '
        'lblLegendAll
        '
        Me.lblLegendAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLegendAll.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lblLegendAll.LegendPicture = Nothing
        Me.lblLegendAll.LegnedName = "All"
        Me.lblLegendAll.Location = New System.Drawing.Point(10, 28)
        Me.lblLegendAll.Name = "lblLegendAll"
        Me.lblLegendAll.Size = New System.Drawing.Size(60, 19)
        Me.lblLegendAll.TabIndex = 6
        '
        'lblLegendSome
        '
        Me.lblLegendSome.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLegendSome.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lblLegendSome.LegendPicture = Nothing
        Me.lblLegendSome.LegnedName = "Some"
        Me.lblLegendSome.Location = New System.Drawing.Point(70, 28)
        Me.lblLegendSome.Name = "lblLegendSome"
        Me.lblLegendSome.Size = New System.Drawing.Size(60, 19)
        Me.lblLegendSome.TabIndex = 7
        '
        'lblLegendNone
        '
        Me.lblLegendNone.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLegendNone.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.lblLegendNone.LegendPicture = Nothing
        Me.lblLegendNone.LegnedName = "None"
        Me.lblLegendNone.Location = New System.Drawing.Point(140, 28)
        Me.lblLegendNone.Name = "lblLegendNone"
        Me.lblLegendNone.Size = New System.Drawing.Size(60, 19)
        Me.lblLegendNone.TabIndex = 8
        '
        'lblDescription
        '
        Me.lblDescription.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDescription.Location = New System.Drawing.Point(575, 29)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(201, 60)
        Me.lblDescription.TabIndex = 2
        Me.lblDescription.Text = "Right-click on a folder or video in the library to schedule it for upload or to r" & _
            "emove an existing upload."
        '
        'lblTitle
        '
        Me.lblTitle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(575, 13)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(148, 16)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "Scheduling Uploads"
        '
        'tvLibraryContent
        '
        Me.tvLibraryContent.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvLibraryContent.BackColor = System.Drawing.Color.Transparent
        Me.tvLibraryContent.Location = New System.Drawing.Point(3, 13)
        Me.tvLibraryContent.Name = "tvLibraryContent"
        Me.tvLibraryContent.Services = Nothing
        Me.tvLibraryContent.Size = New System.Drawing.Size(563, 373)
        Me.tvLibraryContent.TabIndex = 0
        '
        'VideoSyncSettingPanelInSingleTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.pnlUploadStatusLegend)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.tvLibraryContent)
        Me.Name = "VideoSyncSettingPanelInSingleTree"
        Me.Size = New System.Drawing.Size(791, 386)
        Me.pnlUploadStatusLegend.ResumeLayout(False)
        Me.pnlUploadStatusLegend.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents tvLibraryContent As ElvaRia.Upload.Manager.LibrarySyncTree.LibraryTreeView
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Private WithEvents lblDescription As System.Windows.Forms.Label
    Private WithEvents lblLegendTitle As System.Windows.Forms.Label
    Private WithEvents lblLegendSome As ElvaRia.Upload.Manager.FileUploadStatusLegend
    Private WithEvents lblLegendAll As ElvaRia.Upload.Manager.FileUploadStatusLegend
    Private WithEvents lblLegendNone As ElvaRia.Upload.Manager.FileUploadStatusLegend
    Friend WithEvents pnlUploadStatusLegend As System.Windows.Forms.Panel
End Class
