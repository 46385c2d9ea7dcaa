Partial Class frmOption
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents grpExtractionOptions As System.Windows.Forms.GroupBox
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents chkCoverImage As System.Windows.Forms.CheckBox
    Private WithEvents chkResource As System.Windows.Forms.CheckBox
    Private WithEvents chkClkFile As System.Windows.Forms.CheckBox
    Private WithEvents chkChapter As System.Windows.Forms.CheckBox
    Private WithEvents chkSubtitle As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOption))
        Me.grpExtractionOptions = New System.Windows.Forms.GroupBox
        Me.chkSubtitle = New System.Windows.Forms.CheckBox
        Me.chkClkFile = New System.Windows.Forms.CheckBox
        Me.chkResource = New System.Windows.Forms.CheckBox
        Me.chkChapter = New System.Windows.Forms.CheckBox
        Me.chkCoverImage = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.grpExtractionOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpExtractionOptions
        '
        Me.grpExtractionOptions.Controls.Add(Me.chkSubtitle)
        Me.grpExtractionOptions.Controls.Add(Me.chkClkFile)
        Me.grpExtractionOptions.Controls.Add(Me.chkResource)
        Me.grpExtractionOptions.Controls.Add(Me.chkChapter)
        Me.grpExtractionOptions.Controls.Add(Me.chkCoverImage)
        Me.grpExtractionOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpExtractionOptions.Location = New System.Drawing.Point(8, 16)
        Me.grpExtractionOptions.Name = "grpExtractionOptions"
        Me.grpExtractionOptions.Size = New System.Drawing.Size(352, 232)
        Me.grpExtractionOptions.TabIndex = 0
        Me.grpExtractionOptions.TabStop = False
        Me.grpExtractionOptions.Text = "Extract Options"
        '
        'chkSubtitle
        '
        Me.chkSubtitle.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSubtitle.Location = New System.Drawing.Point(24, 112)
        Me.chkSubtitle.Name = "chkSubtitle"
        Me.chkSubtitle.Size = New System.Drawing.Size(312, 24)
        Me.chkSubtitle.TabIndex = 4
        Me.chkSubtitle.Text = "Subtitle"
        '
        'chkClkFile
        '
        Me.chkClkFile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkClkFile.Location = New System.Drawing.Point(24, 192)
        Me.chkClkFile.Name = "chkClkFile"
        Me.chkClkFile.Size = New System.Drawing.Size(312, 24)
        Me.chkClkFile.TabIndex = 3
        Me.chkClkFile.Text = "CLK File"
        '
        'chkResource
        '
        Me.chkResource.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkResource.Location = New System.Drawing.Point(24, 152)
        Me.chkResource.Name = "chkResource"
        Me.chkResource.Size = New System.Drawing.Size(312, 24)
        Me.chkResource.TabIndex = 2
        Me.chkResource.Text = "Resource"
        '
        'chkChapter
        '
        Me.chkChapter.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkChapter.Location = New System.Drawing.Point(24, 72)
        Me.chkChapter.Name = "chkChapter"
        Me.chkChapter.Size = New System.Drawing.Size(312, 24)
        Me.chkChapter.TabIndex = 1
        Me.chkChapter.Text = "Video Chapter"
        '
        'chkCoverImage
        '
        Me.chkCoverImage.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkCoverImage.Location = New System.Drawing.Point(24, 32)
        Me.chkCoverImage.Name = "chkCoverImage"
        Me.chkCoverImage.Size = New System.Drawing.Size(312, 24)
        Me.chkCoverImage.TabIndex = 0
        Me.chkCoverImage.Text = "Cover Image"
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(192, 264)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(280, 264)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'frmOption
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(368, 304)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.grpExtractionOptions)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmOption"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Video Extract Option"
        Me.grpExtractionOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
