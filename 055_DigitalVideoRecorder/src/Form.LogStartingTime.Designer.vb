Partial Class CDVRWorkingDirectoryForm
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents okBtn As System.Windows.Forms.Button
    Friend WithEvents cancelBtn As System.Windows.Forms.Button
    Friend WithEvents browseButton As System.Windows.Forms.Button
    Friend WithEvents workingFoldTextBox As System.Windows.Forms.TextBox
    Friend WithEvents msgLabel As System.Windows.Forms.Label
    Friend WithEvents fileTransferProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents applyBtn As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CDVRWorkingDirectoryForm))
        Me.msgLabel = New System.Windows.Forms.Label()
        Me.workingFoldTextBox = New System.Windows.Forms.TextBox()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.browseButton = New System.Windows.Forms.Button()
        Me.okBtn = New System.Windows.Forms.Button()
        Me.cancelBtn = New System.Windows.Forms.Button()
        Me.fileTransferProgressBar = New System.Windows.Forms.ProgressBar()
        Me.applyBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'msgLabel
        '
        Me.msgLabel.Location = New System.Drawing.Point(8, 8)
        Me.msgLabel.Name = "msgLabel"
        Me.msgLabel.Size = New System.Drawing.Size(344, 81)
        Me.msgLabel.TabIndex = 0
        Me.msgLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'workingFoldTextBox
        '
        Me.workingFoldTextBox.Location = New System.Drawing.Point(8, 101)
        Me.workingFoldTextBox.Name = "workingFoldTextBox"
        Me.workingFoldTextBox.ReadOnly = True
        Me.workingFoldTextBox.Size = New System.Drawing.Size(312, 23)
        Me.workingFoldTextBox.TabIndex = 1
        Me.workingFoldTextBox.TabStop = False
        '
        'browseButton
        '
        Me.browseButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.browseButton.Location = New System.Drawing.Point(328, 101)
        Me.browseButton.Name = "browseButton"
        Me.browseButton.Size = New System.Drawing.Size(20, 20)
        Me.browseButton.TabIndex = 2
        Me.browseButton.Text = "..."
        '
        'okBtn
        '
        Me.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.okBtn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.okBtn.Location = New System.Drawing.Point(112, 128)
        Me.okBtn.Name = "okBtn"
        Me.okBtn.Size = New System.Drawing.Size(72, 24)
        Me.okBtn.TabIndex = 3
        Me.okBtn.Text = "OK"
        '
        'cancelBtn
        '
        Me.cancelBtn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cancelBtn.Location = New System.Drawing.Point(192, 128)
        Me.cancelBtn.Name = "cancelBtn"
        Me.cancelBtn.Size = New System.Drawing.Size(72, 24)
        Me.cancelBtn.TabIndex = 4
        Me.cancelBtn.Text = "Cancel"
        '
        'fileTransferProgressBar
        '
        Me.fileTransferProgressBar.Location = New System.Drawing.Point(8, 159)
        Me.fileTransferProgressBar.Name = "fileTransferProgressBar"
        Me.fileTransferProgressBar.Size = New System.Drawing.Size(336, 20)
        Me.fileTransferProgressBar.Step = 100
        Me.fileTransferProgressBar.TabIndex = 6
        '
        'applyBtn
        '
        Me.applyBtn.Enabled = False
        Me.applyBtn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.applyBtn.Location = New System.Drawing.Point(272, 128)
        Me.applyBtn.Name = "applyBtn"
        Me.applyBtn.Size = New System.Drawing.Size(75, 24)
        Me.applyBtn.TabIndex = 5
        Me.applyBtn.Text = "Apply"
        '
        'CDVRWorkingDirectoryForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(354, 187)
        Me.Controls.Add(Me.applyBtn)
        Me.Controls.Add(Me.fileTransferProgressBar)
        Me.Controls.Add(Me.okBtn)
        Me.Controls.Add(Me.browseButton)
        Me.Controls.Add(Me.workingFoldTextBox)
        Me.Controls.Add(Me.msgLabel)
        Me.Controls.Add(Me.cancelBtn)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CDVRWorkingDirectoryForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Recording Folder"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
