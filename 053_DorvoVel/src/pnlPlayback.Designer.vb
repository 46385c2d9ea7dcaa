<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class pnlPlayback
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then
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
        Me.trkPlaybackPitch = New System.Windows.Forms.TrackBar()
        Me.grbPitch = New System.Windows.Forms.GroupBox()
        Me.lblPitchPct = New System.Windows.Forms.Label()
        Me.lblPitchHigh = New System.Windows.Forms.Label()
        Me.lblPitchLow = New System.Windows.Forms.Label()
        Me.btnResetPlaybackPitch = New System.Windows.Forms.Button()
        Me.grbRate = New System.Windows.Forms.GroupBox()
        Me.trkPlaybackRate = New System.Windows.Forms.TrackBar()
        Me.btnResetPlaybackRate = New System.Windows.Forms.Button()
        Me.lblRateTitle = New System.Windows.Forms.Label()
        Me.numRate = New System.Windows.Forms.NumericUpDown()
        Me.lblRateFast = New System.Windows.Forms.Label()
        Me.lblRateDescription = New System.Windows.Forms.Label()
        Me.lblRateSlow = New System.Windows.Forms.Label()
        Me.lblRateSymbol = New System.Windows.Forms.Label()
        CType(Me.trkPlaybackPitch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbPitch.SuspendLayout()
        Me.grbRate.SuspendLayout()
        CType(Me.trkPlaybackRate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'trkPlaybackPitch
        '
        Me.trkPlaybackPitch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trkPlaybackPitch.Location = New System.Drawing.Point(6, 32)
        Me.trkPlaybackPitch.Name = "trkPlaybackPitch"
        Me.trkPlaybackPitch.Size = New System.Drawing.Size(403, 45)
        Me.trkPlaybackPitch.TabIndex = 2
        '
        'grbPitch
        '
        Me.grbPitch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbPitch.Controls.Add(Me.lblPitchPct)
        Me.grbPitch.Controls.Add(Me.lblPitchHigh)
        Me.grbPitch.Controls.Add(Me.lblPitchLow)
        Me.grbPitch.Controls.Add(Me.trkPlaybackPitch)
        Me.grbPitch.Controls.Add(Me.btnResetPlaybackPitch)
        Me.grbPitch.Location = New System.Drawing.Point(9, 133)
        Me.grbPitch.Name = "grbPitch"
        Me.grbPitch.Size = New System.Drawing.Size(415, 111)
        Me.grbPitch.TabIndex = 6
        Me.grbPitch.TabStop = False
        Me.grbPitch.Text = "Pitch"
        Me.grbPitch.Visible = False
        '
        'lblPitchPct
        '
        Me.lblPitchPct.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPitchPct.AutoSize = True
        Me.lblPitchPct.Location = New System.Drawing.Point(370, 81)
        Me.lblPitchPct.Name = "lblPitchPct"
        Me.lblPitchPct.Size = New System.Drawing.Size(33, 13)
        Me.lblPitchPct.TabIndex = 4
        Me.lblPitchPct.Text = "100%"
        '
        'lblPitchHigh
        '
        Me.lblPitchHigh.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPitchHigh.AutoSize = True
        Me.lblPitchHigh.Location = New System.Drawing.Point(380, 16)
        Me.lblPitchHigh.Name = "lblPitchHigh"
        Me.lblPitchHigh.Size = New System.Drawing.Size(29, 13)
        Me.lblPitchHigh.TabIndex = 1
        Me.lblPitchHigh.Text = "High"
        '
        'lblPitchLow
        '
        Me.lblPitchLow.AutoSize = True
        Me.lblPitchLow.Location = New System.Drawing.Point(6, 16)
        Me.lblPitchLow.Name = "lblPitchLow"
        Me.lblPitchLow.Size = New System.Drawing.Size(27, 13)
        Me.lblPitchLow.TabIndex = 0
        Me.lblPitchLow.Text = "Low"
        '
        'btnResetPlaybackPitch
        '
        Me.btnResetPlaybackPitch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnResetPlaybackPitch.Location = New System.Drawing.Point(6, 76)
        Me.btnResetPlaybackPitch.Name = "btnResetPlaybackPitch"
        Me.btnResetPlaybackPitch.Size = New System.Drawing.Size(75, 23)
        Me.btnResetPlaybackPitch.TabIndex = 3
        Me.btnResetPlaybackPitch.Text = "Reset"
        Me.btnResetPlaybackPitch.UseVisualStyleBackColor = True
        '
        'grbRate
        '
        Me.grbRate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbRate.Controls.Add(Me.trkPlaybackRate)
        Me.grbRate.Controls.Add(Me.btnResetPlaybackRate)
        Me.grbRate.Controls.Add(Me.lblRateTitle)
        Me.grbRate.Controls.Add(Me.numRate)
        Me.grbRate.Controls.Add(Me.lblRateFast)
        Me.grbRate.Controls.Add(Me.lblRateDescription)
        Me.grbRate.Controls.Add(Me.lblRateSlow)
        Me.grbRate.Controls.Add(Me.lblRateSymbol)
        Me.grbRate.Location = New System.Drawing.Point(9, 3)
        Me.grbRate.Name = "grbRate"
        Me.grbRate.Size = New System.Drawing.Size(415, 124)
        Me.grbRate.TabIndex = 5
        Me.grbRate.TabStop = False
        Me.grbRate.Text = "Speed"
        '
        'trkPlaybackRate
        '
        Me.trkPlaybackRate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trkPlaybackRate.Location = New System.Drawing.Point(6, 32)
        Me.trkPlaybackRate.Name = "trkPlaybackRate"
        Me.trkPlaybackRate.Size = New System.Drawing.Size(403, 45)
        Me.trkPlaybackRate.TabIndex = 2
        Me.trkPlaybackRate.TickStyle = System.Windows.Forms.TickStyle.Both
        '
        'btnResetPlaybackRate
        '
        Me.btnResetPlaybackRate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnResetPlaybackRate.Location = New System.Drawing.Point(6, 85)
        Me.btnResetPlaybackRate.Name = "btnResetPlaybackRate"
        Me.btnResetPlaybackRate.Size = New System.Drawing.Size(75, 23)
        Me.btnResetPlaybackRate.TabIndex = 3
        Me.btnResetPlaybackRate.Text = "Reset"
        Me.btnResetPlaybackRate.UseVisualStyleBackColor = True
        '
        'lblRateTitle
        '
        Me.lblRateTitle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblRateTitle.AutoSize = True
        Me.lblRateTitle.Location = New System.Drawing.Point(87, 90)
        Me.lblRateTitle.Name = "lblRateTitle"
        Me.lblRateTitle.Size = New System.Drawing.Size(33, 13)
        Me.lblRateTitle.TabIndex = 4
        Me.lblRateTitle.Text = "Rate:"
        '
        'numRate
        '
        Me.numRate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.numRate.Location = New System.Drawing.Point(126, 88)
        Me.numRate.Name = "numRate"
        Me.numRate.Size = New System.Drawing.Size(44, 20)
        Me.numRate.TabIndex = 5
        Me.numRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblRateFast
        '
        Me.lblRateFast.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRateFast.AutoSize = True
        Me.lblRateFast.Location = New System.Drawing.Point(382, 16)
        Me.lblRateFast.Name = "lblRateFast"
        Me.lblRateFast.Size = New System.Drawing.Size(27, 13)
        Me.lblRateFast.TabIndex = 1
        Me.lblRateFast.Text = "Fast"
        '
        'lblRateDescription
        '
        Me.lblRateDescription.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblRateDescription.AutoSize = True
        Me.lblRateDescription.Location = New System.Drawing.Point(188, 90)
        Me.lblRateDescription.Name = "lblRateDescription"
        Me.lblRateDescription.Size = New System.Drawing.Size(196, 13)
        Me.lblRateDescription.TabIndex = 0
        Me.lblRateDescription.Text = "(38-162, 100 is normal speed) (Dynamic)"
        '
        'lblRateSlow
        '
        Me.lblRateSlow.AutoSize = True
        Me.lblRateSlow.Location = New System.Drawing.Point(6, 16)
        Me.lblRateSlow.Name = "lblRateSlow"
        Me.lblRateSlow.Size = New System.Drawing.Size(30, 13)
        Me.lblRateSlow.TabIndex = 0
        Me.lblRateSlow.Text = "Slow"
        '
        'lblRateSymbol
        '
        Me.lblRateSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblRateSymbol.AutoSize = True
        Me.lblRateSymbol.Location = New System.Drawing.Point(167, 90)
        Me.lblRateSymbol.Name = "lblRateSymbol"
        Me.lblRateSymbol.Size = New System.Drawing.Size(15, 13)
        Me.lblRateSymbol.TabIndex = 6
        Me.lblRateSymbol.Text = "%"
        '
        'pnlPlayback
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grbPitch)
        Me.Controls.Add(Me.grbRate)
        Me.Name = "pnlPlayback"
        Me.Size = New System.Drawing.Size(433, 333)
        CType(Me.trkPlaybackPitch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbPitch.ResumeLayout(False)
        Me.grbPitch.PerformLayout()
        Me.grbRate.ResumeLayout(False)
        Me.grbRate.PerformLayout()
        CType(Me.trkPlaybackRate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents trkPlaybackPitch As System.Windows.Forms.TrackBar
    Private WithEvents grbPitch As System.Windows.Forms.GroupBox
    Private WithEvents lblPitchPct As System.Windows.Forms.Label
    Private WithEvents lblPitchHigh As System.Windows.Forms.Label
    Private WithEvents lblPitchLow As System.Windows.Forms.Label
    Private WithEvents btnResetPlaybackPitch As System.Windows.Forms.Button
    Private WithEvents grbRate As System.Windows.Forms.GroupBox
    Private WithEvents trkPlaybackRate As System.Windows.Forms.TrackBar
    Private WithEvents btnResetPlaybackRate As System.Windows.Forms.Button
    Private WithEvents lblRateTitle As System.Windows.Forms.Label
    Private WithEvents numRate As System.Windows.Forms.NumericUpDown
    Private WithEvents lblRateFast As System.Windows.Forms.Label
    Private WithEvents lblRateDescription As System.Windows.Forms.Label
    Private WithEvents lblRateSlow As System.Windows.Forms.Label
    Private WithEvents lblRateSymbol As System.Windows.Forms.Label

End Class
