<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutoSegmentForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AutoSegmentForm))
        Me.ssLabel = New System.Windows.Forms.Label
        Me.mmLabel = New System.Windows.Forms.Label
        Me.autoInsertSecondsTextBox = New System.Windows.Forms.TextBox
        Me.autoInsertMinutesTextBox = New System.Windows.Forms.TextBox
        Me.OKBtn = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.cancelBtn = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ssLabel
        '
        Me.ssLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ssLabel.Location = New System.Drawing.Point(177, 18)
        Me.ssLabel.Name = "ssLabel"
        Me.ssLabel.Size = New System.Drawing.Size(16, 16)
        Me.ssLabel.TabIndex = 4
        Me.ssLabel.Text = "s"
        Me.ssLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'mmLabel
        '
        Me.mmLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.mmLabel.Location = New System.Drawing.Point(136, 18)
        Me.mmLabel.Name = "mmLabel"
        Me.mmLabel.Size = New System.Drawing.Size(16, 16)
        Me.mmLabel.TabIndex = 2
        Me.mmLabel.Text = "m"
        Me.mmLabel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'autoInsertSecondsTextBox
        '
        Me.autoInsertSecondsTextBox.Location = New System.Drawing.Point(153, 16)
        Me.autoInsertSecondsTextBox.MaxLength = 2
        Me.autoInsertSecondsTextBox.Name = "autoInsertSecondsTextBox"
        Me.autoInsertSecondsTextBox.Size = New System.Drawing.Size(24, 23)
        Me.autoInsertSecondsTextBox.TabIndex = 3
        Me.autoInsertSecondsTextBox.Text = "00"
        '
        'autoInsertMinutesTextBox
        '
        Me.autoInsertMinutesTextBox.Location = New System.Drawing.Point(112, 16)
        Me.autoInsertMinutesTextBox.MaxLength = 2
        Me.autoInsertMinutesTextBox.Name = "autoInsertMinutesTextBox"
        Me.autoInsertMinutesTextBox.Size = New System.Drawing.Size(24, 23)
        Me.autoInsertMinutesTextBox.TabIndex = 1
        Me.autoInsertMinutesTextBox.Text = "0"
        Me.autoInsertMinutesTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'OKBtn
        '
        Me.OKBtn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.OKBtn.Location = New System.Drawing.Point(57, 48)
        Me.OKBtn.Name = "OKBtn"
        Me.OKBtn.Size = New System.Drawing.Size(64, 24)
        Me.OKBtn.TabIndex = 5
        Me.OKBtn.Text = "OK"
        '
        'Label1
        '
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Location = New System.Drawing.Point(8, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Auto Segment Into:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'cancelBtn
        '
        Me.cancelBtn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cancelBtn.Location = New System.Drawing.Point(128, 48)
        Me.cancelBtn.Name = "cancelBtn"
        Me.cancelBtn.Size = New System.Drawing.Size(64, 24)
        Me.cancelBtn.TabIndex = 6
        Me.cancelBtn.Text = "Cancel"
        '
        'AutoSegmentForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(202, 80)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.OKBtn)
        Me.Controls.Add(Me.ssLabel)
        Me.Controls.Add(Me.mmLabel)
        Me.Controls.Add(Me.autoInsertSecondsTextBox)
        Me.Controls.Add(Me.autoInsertMinutesTextBox)
        Me.Controls.Add(Me.cancelBtn)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AutoSegmentForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Chapter Auto Segment"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ssLabel As System.Windows.Forms.Label
    Friend WithEvents mmLabel As System.Windows.Forms.Label
    Friend WithEvents autoInsertSecondsTextBox As System.Windows.Forms.TextBox
    Friend WithEvents autoInsertMinutesTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OKBtn As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cancelBtn As System.Windows.Forms.Button
End Class
