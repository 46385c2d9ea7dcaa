<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VideoProcessDetailsForm
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VideoProcessDetailsForm))
        Me.picTitle = New System.Windows.Forms.PictureBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.pnlVideoTitle = New ElvaRia.Upload.Manager.VideoTitlePanel()
        Me.pnlChapterProgress = New ElvaRia.Upload.Manager.VideoChapterProgressPanel()
        CType(Me.picTitle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picTitle
        '
        Me.picTitle.BackColor = System.Drawing.Color.Transparent
        Me.picTitle.Location = New System.Drawing.Point(12, 12)
        Me.picTitle.Name = "picTitle"
        Me.picTitle.Size = New System.Drawing.Size(442, 32)
        Me.picTitle.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picTitle.TabIndex = 2
        Me.picTitle.TabStop = False
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(631, 337)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'pnlVideoTitle
        '
        Me.pnlVideoTitle.BackColor = System.Drawing.Color.Transparent
        Me.pnlVideoTitle.Location = New System.Drawing.Point(12, 50)
        Me.pnlVideoTitle.Name = "pnlVideoTitle"
        Me.pnlVideoTitle.Record = Nothing
        Me.pnlVideoTitle.Services = Nothing
        Me.pnlVideoTitle.Size = New System.Drawing.Size(610, 40)
        Me.pnlVideoTitle.TabIndex = 5
        '
        'pnlChapterProgress
        '
        Me.pnlChapterProgress.BackColor = System.Drawing.Color.Transparent
        Me.pnlChapterProgress.Location = New System.Drawing.Point(12, 96)
        Me.pnlChapterProgress.Name = "pnlChapterProgress"
        Me.pnlChapterProgress.Record = Nothing
        Me.pnlChapterProgress.Services = Nothing
        Me.pnlChapterProgress.Size = New System.Drawing.Size(694, 235)
        Me.pnlChapterProgress.TabIndex = 3
        '
        'VideoProcessDetailsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(718, 372)
        Me.Controls.Add(Me.pnlVideoTitle)
        Me.Controls.Add(Me.pnlChapterProgress)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.picTitle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "VideoProcessDetailsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ElvaRia Online - [video title]"
        CType(Me.picTitle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents picTitle As System.Windows.Forms.PictureBox
    Private WithEvents pnlChapterProgress As ElvaRia.Upload.Manager.VideoChapterProgressPanel
    Private WithEvents btnClose As System.Windows.Forms.Button
    Private WithEvents pnlVideoTitle As ElvaRia.Upload.Manager.VideoTitlePanel

End Class
