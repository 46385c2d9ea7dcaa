<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPreference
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPreference))
        Me.btnResetAll = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.tvPreferenceOptions = New System.Windows.Forms.TreeView()
        Me.ctnPreferenceOptions = New System.Windows.Forms.SplitContainer()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.lblCmdSeparator = New System.Windows.Forms.Label()
        Me.ctnPreferenceOptions.Panel1.SuspendLayout()
        Me.ctnPreferenceOptions.Panel2.SuspendLayout()
        Me.ctnPreferenceOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnResetAll
        '
        Me.btnResetAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnResetAll.Location = New System.Drawing.Point(504, 351)
        Me.btnResetAll.Name = "btnResetAll"
        Me.btnResetAll.Size = New System.Drawing.Size(75, 23)
        Me.btnResetAll.TabIndex = 2
        Me.btnResetAll.Text = "Reset All"
        Me.btnResetAll.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(585, 351)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'tvPreferenceOptions
        '
        Me.tvPreferenceOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvPreferenceOptions.Location = New System.Drawing.Point(3, 3)
        Me.tvPreferenceOptions.Name = "tvPreferenceOptions"
        Me.tvPreferenceOptions.ShowNodeToolTips = True
        Me.tvPreferenceOptions.Size = New System.Drawing.Size(145, 327)
        Me.tvPreferenceOptions.TabIndex = 4
        '
        'ctnPreferenceOptions
        '
        Me.ctnPreferenceOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctnPreferenceOptions.Location = New System.Drawing.Point(12, 12)
        Me.ctnPreferenceOptions.Name = "ctnPreferenceOptions"
        '
        'ctnPreferenceOptions.Panel1
        '
        Me.ctnPreferenceOptions.Panel1.Controls.Add(Me.tvPreferenceOptions)
        '
        'ctnPreferenceOptions.Panel2
        '
        Me.ctnPreferenceOptions.Panel2.Controls.Add(Me.lblPrompt)
        Me.ctnPreferenceOptions.Panel2.Controls.Add(Me.lblCmdSeparator)
        Me.ctnPreferenceOptions.Size = New System.Drawing.Size(648, 333)
        Me.ctnPreferenceOptions.SplitterDistance = 151
        Me.ctnPreferenceOptions.TabIndex = 5
        '
        'lblPrompt
        '
        Me.lblPrompt.AutoSize = True
        Me.lblPrompt.Location = New System.Drawing.Point(131, 165)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(218, 13)
        Me.lblPrompt.TabIndex = 5
        Me.lblPrompt.Text = "Please select a preference option on the left."
        '
        'lblCmdSeparator
        '
        Me.lblCmdSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCmdSeparator.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCmdSeparator.Location = New System.Drawing.Point(-1, 331)
        Me.lblCmdSeparator.Name = "lblCmdSeparator"
        Me.lblCmdSeparator.Size = New System.Drawing.Size(494, 2)
        Me.lblCmdSeparator.TabIndex = 4
        '
        'frmPreference
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(672, 386)
        Me.ControlBox = False
        Me.Controls.Add(Me.ctnPreferenceOptions)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnResetAll)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmPreference"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Preferences"
        Me.ctnPreferenceOptions.Panel1.ResumeLayout(False)
        Me.ctnPreferenceOptions.Panel2.ResumeLayout(False)
        Me.ctnPreferenceOptions.Panel2.PerformLayout()
        Me.ctnPreferenceOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblCmdSeparator As System.Windows.Forms.Label
    Private WithEvents tvPreferenceOptions As System.Windows.Forms.TreeView
    Private WithEvents ctnPreferenceOptions As System.Windows.Forms.SplitContainer
    Private WithEvents btnResetAll As System.Windows.Forms.Button
    Private WithEvents btnClose As System.Windows.Forms.Button
    Private WithEvents lblPrompt As System.Windows.Forms.Label
End Class
