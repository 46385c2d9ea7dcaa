<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class pnlNavigation
    Inherits System.Windows.Forms.UserControl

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
        Me.grbNaviBasicSpeed = New System.Windows.Forms.GroupBox()
        Me.trkNavigationSpeed = New System.Windows.Forms.TrackBar()
        Me.lblNaviAccuracyMeasurement = New System.Windows.Forms.Label()
        Me.lblNaviSpeedAccuracy = New System.Windows.Forms.Label()
        Me.cmbNaviAccuracy = New System.Windows.Forms.ComboBox()
        Me.grbNaviDetails = New System.Windows.Forms.GroupBox()
        Me.lblNaviSpeed = New System.Windows.Forms.Label()
        Me.txtNavigationSpeedDescription = New System.Windows.Forms.TextBox()
        Me.lblNaviSpeedScaleMeasurement = New System.Windows.Forms.Label()
        Me.cmbNaviSpeed = New System.Windows.Forms.ComboBox()
        Me.lblNaviSpeedScale = New System.Windows.Forms.Label()
        Me.cmbNaviSpeedScale = New System.Windows.Forms.ComboBox()
        Me.lblNaviSpeedMeasurement = New System.Windows.Forms.Label()
        Me.grbNaviBasicSpeed.SuspendLayout()
        CType(Me.trkNavigationSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbNaviDetails.SuspendLayout()
        Me.SuspendLayout()
        '
        'grbNaviBasicSpeed
        '
        Me.grbNaviBasicSpeed.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbNaviBasicSpeed.Controls.Add(Me.trkNavigationSpeed)
        Me.grbNaviBasicSpeed.Controls.Add(Me.lblNaviAccuracyMeasurement)
        Me.grbNaviBasicSpeed.Controls.Add(Me.lblNaviSpeedAccuracy)
        Me.grbNaviBasicSpeed.Controls.Add(Me.cmbNaviAccuracy)
        Me.grbNaviBasicSpeed.Location = New System.Drawing.Point(9, 3)
        Me.grbNaviBasicSpeed.Name = "grbNaviBasicSpeed"
        Me.grbNaviBasicSpeed.Size = New System.Drawing.Size(409, 106)
        Me.grbNaviBasicSpeed.TabIndex = 13
        Me.grbNaviBasicSpeed.TabStop = False
        Me.grbNaviBasicSpeed.Text = "Basic Speed"
        '
        'trkNavigationSpeed
        '
        Me.trkNavigationSpeed.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trkNavigationSpeed.Location = New System.Drawing.Point(6, 19)
        Me.trkNavigationSpeed.Name = "trkNavigationSpeed"
        Me.trkNavigationSpeed.Size = New System.Drawing.Size(397, 45)
        Me.trkNavigationSpeed.TabIndex = 0
        '
        'lblNaviAccuracyMeasurement
        '
        Me.lblNaviAccuracyMeasurement.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNaviAccuracyMeasurement.AutoSize = True
        Me.lblNaviAccuracyMeasurement.Location = New System.Drawing.Point(231, 75)
        Me.lblNaviAccuracyMeasurement.Name = "lblNaviAccuracyMeasurement"
        Me.lblNaviAccuracyMeasurement.Size = New System.Drawing.Size(80, 13)
        Me.lblNaviAccuracyMeasurement.TabIndex = 12
        Me.lblNaviAccuracyMeasurement.Text = "(1/100 second)"
        '
        'lblNaviSpeedAccuracy
        '
        Me.lblNaviSpeedAccuracy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNaviSpeedAccuracy.AutoSize = True
        Me.lblNaviSpeedAccuracy.Location = New System.Drawing.Point(46, 75)
        Me.lblNaviSpeedAccuracy.Name = "lblNaviSpeedAccuracy"
        Me.lblNaviSpeedAccuracy.Size = New System.Drawing.Size(52, 13)
        Me.lblNaviSpeedAccuracy.TabIndex = 10
        Me.lblNaviSpeedAccuracy.Text = "Accuracy"
        '
        'cmbNaviAccuracy
        '
        Me.cmbNaviAccuracy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbNaviAccuracy.FormattingEnabled = True
        Me.cmbNaviAccuracy.Location = New System.Drawing.Point(104, 72)
        Me.cmbNaviAccuracy.Name = "cmbNaviAccuracy"
        Me.cmbNaviAccuracy.Size = New System.Drawing.Size(121, 21)
        Me.cmbNaviAccuracy.TabIndex = 11
        '
        'grbNaviDetails
        '
        Me.grbNaviDetails.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbNaviDetails.Controls.Add(Me.lblNaviSpeed)
        Me.grbNaviDetails.Controls.Add(Me.txtNavigationSpeedDescription)
        Me.grbNaviDetails.Controls.Add(Me.lblNaviSpeedScaleMeasurement)
        Me.grbNaviDetails.Controls.Add(Me.cmbNaviSpeed)
        Me.grbNaviDetails.Controls.Add(Me.lblNaviSpeedScale)
        Me.grbNaviDetails.Controls.Add(Me.cmbNaviSpeedScale)
        Me.grbNaviDetails.Controls.Add(Me.lblNaviSpeedMeasurement)
        Me.grbNaviDetails.Location = New System.Drawing.Point(9, 115)
        Me.grbNaviDetails.Name = "grbNaviDetails"
        Me.grbNaviDetails.Size = New System.Drawing.Size(409, 192)
        Me.grbNaviDetails.TabIndex = 14
        Me.grbNaviDetails.TabStop = False
        Me.grbNaviDetails.Text = "Details"
        '
        'lblNaviSpeed
        '
        Me.lblNaviSpeed.AutoSize = True
        Me.lblNaviSpeed.Location = New System.Drawing.Point(6, 22)
        Me.lblNaviSpeed.Name = "lblNaviSpeed"
        Me.lblNaviSpeed.Size = New System.Drawing.Size(92, 13)
        Me.lblNaviSpeed.TabIndex = 1
        Me.lblNaviSpeed.Text = "Navigation Speed"
        '
        'txtNavigationSpeedDescription
        '
        Me.txtNavigationSpeedDescription.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNavigationSpeedDescription.BackColor = System.Drawing.SystemColors.Control
        Me.txtNavigationSpeedDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtNavigationSpeedDescription.Location = New System.Drawing.Point(9, 73)
        Me.txtNavigationSpeedDescription.Multiline = True
        Me.txtNavigationSpeedDescription.Name = "txtNavigationSpeedDescription"
        Me.txtNavigationSpeedDescription.ReadOnly = True
        Me.txtNavigationSpeedDescription.Size = New System.Drawing.Size(394, 113)
        Me.txtNavigationSpeedDescription.TabIndex = 6
        '
        'lblNaviSpeedScaleMeasurement
        '
        Me.lblNaviSpeedScaleMeasurement.AutoSize = True
        Me.lblNaviSpeedScaleMeasurement.Location = New System.Drawing.Point(230, 49)
        Me.lblNaviSpeedScaleMeasurement.Name = "lblNaviSpeedScaleMeasurement"
        Me.lblNaviSpeedScaleMeasurement.Size = New System.Drawing.Size(31, 13)
        Me.lblNaviSpeedScaleMeasurement.TabIndex = 9
        Me.lblNaviSpeedScaleMeasurement.Text = "times"
        '
        'cmbNaviSpeed
        '
        Me.cmbNaviSpeed.FormattingEnabled = True
        Me.cmbNaviSpeed.Location = New System.Drawing.Point(104, 19)
        Me.cmbNaviSpeed.Name = "cmbNaviSpeed"
        Me.cmbNaviSpeed.Size = New System.Drawing.Size(120, 21)
        Me.cmbNaviSpeed.TabIndex = 5
        Me.cmbNaviSpeed.Text = "5"
        '
        'lblNaviSpeedScale
        '
        Me.lblNaviSpeedScale.AutoSize = True
        Me.lblNaviSpeedScale.Location = New System.Drawing.Point(6, 49)
        Me.lblNaviSpeedScale.Name = "lblNaviSpeedScale"
        Me.lblNaviSpeedScale.Size = New System.Drawing.Size(93, 13)
        Me.lblNaviSpeedScale.TabIndex = 7
        Me.lblNaviSpeedScale.Text = "Acceleration Fator"
        '
        'cmbNaviSpeedScale
        '
        Me.cmbNaviSpeedScale.FormattingEnabled = True
        Me.cmbNaviSpeedScale.Location = New System.Drawing.Point(103, 46)
        Me.cmbNaviSpeedScale.Name = "cmbNaviSpeedScale"
        Me.cmbNaviSpeedScale.Size = New System.Drawing.Size(121, 21)
        Me.cmbNaviSpeedScale.TabIndex = 8
        '
        'lblNaviSpeedMeasurement
        '
        Me.lblNaviSpeedMeasurement.AutoSize = True
        Me.lblNaviSpeedMeasurement.Location = New System.Drawing.Point(230, 22)
        Me.lblNaviSpeedMeasurement.Name = "lblNaviSpeedMeasurement"
        Me.lblNaviSpeedMeasurement.Size = New System.Drawing.Size(47, 13)
        Me.lblNaviSpeedMeasurement.TabIndex = 4
        Me.lblNaviSpeedMeasurement.Text = "seconds"
        '
        'pnlNavigation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grbNaviDetails)
        Me.Controls.Add(Me.grbNaviBasicSpeed)
        Me.Name = "pnlNavigation"
        Me.Size = New System.Drawing.Size(433, 333)
        Me.grbNaviBasicSpeed.ResumeLayout(False)
        Me.grbNaviBasicSpeed.PerformLayout()
        CType(Me.trkNavigationSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbNaviDetails.ResumeLayout(False)
        Me.grbNaviDetails.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents grbNaviBasicSpeed As System.Windows.Forms.GroupBox
    Private WithEvents trkNavigationSpeed As System.Windows.Forms.TrackBar
    Private WithEvents lblNaviAccuracyMeasurement As System.Windows.Forms.Label
    Private WithEvents lblNaviSpeedAccuracy As System.Windows.Forms.Label
    Private WithEvents cmbNaviAccuracy As System.Windows.Forms.ComboBox
    Private WithEvents grbNaviDetails As System.Windows.Forms.GroupBox
    Private WithEvents lblNaviSpeed As System.Windows.Forms.Label
    Private WithEvents txtNavigationSpeedDescription As System.Windows.Forms.TextBox
    Private WithEvents lblNaviSpeedScaleMeasurement As System.Windows.Forms.Label
    Private WithEvents cmbNaviSpeed As System.Windows.Forms.ComboBox
    Private WithEvents lblNaviSpeedScale As System.Windows.Forms.Label
    Private WithEvents cmbNaviSpeedScale As System.Windows.Forms.ComboBox
    Private WithEvents lblNaviSpeedMeasurement As System.Windows.Forms.Label

End Class
