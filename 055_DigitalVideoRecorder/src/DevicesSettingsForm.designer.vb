Partial Class DevicesSettingsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents OKBtn As System.Windows.Forms.Button
    Friend WithEvents cancelBtn As System.Windows.Forms.Button
    Friend WithEvents tunersGroupBox As System.Windows.Forms.GroupBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DevicesSettingsForm))
        Me.OKBtn = New System.Windows.Forms.Button
        Me.cancelBtn = New System.Windows.Forms.Button
        Me.tunersGroupBox = New System.Windows.Forms.GroupBox
        Me.SuspendLayout()
        '
        'OKBtn
        '
        Me.OKBtn.Enabled = False
        Me.OKBtn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.OKBtn.Location = New System.Drawing.Point(128, 113)
        Me.OKBtn.Name = "OKBtn"
        Me.OKBtn.Size = New System.Drawing.Size(64, 24)
        Me.OKBtn.TabIndex = 5
        Me.OKBtn.Text = "OK"
        '
        'cancelBtn
        '
        Me.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cancelBtn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cancelBtn.Location = New System.Drawing.Point(198, 113)
        Me.cancelBtn.Name = "cancelBtn"
        Me.cancelBtn.Size = New System.Drawing.Size(64, 24)
        Me.cancelBtn.TabIndex = 6
        Me.cancelBtn.Text = "Cancel"
        '
        'tunersGroupBox
        '
        Me.tunersGroupBox.Location = New System.Drawing.Point(12, 8)
        Me.tunersGroupBox.Name = "tunersGroupBox"
        Me.tunersGroupBox.Size = New System.Drawing.Size(250, 99)
        Me.tunersGroupBox.TabIndex = 0
        Me.tunersGroupBox.TabStop = False
        Me.tunersGroupBox.Text = "Select Tuners : Maximum {0} Tuner(s)"
        '
        'DevicesSettingsForm
        '
        Me.AcceptButton = Me.OKBtn
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.CancelButton = Me.cancelBtn
        Me.ClientSize = New System.Drawing.Size(274, 146)
        Me.Controls.Add(Me.OKBtn)
        Me.Controls.Add(Me.cancelBtn)
        Me.Controls.Add(Me.tunersGroupBox)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DevicesSettingsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Tuner Settings"
        Me.ResumeLayout(False)

    End Sub
End Class
