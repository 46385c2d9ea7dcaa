<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNavigation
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNavigation))
        Me.grbNavigationSpeed = New System.Windows.Forms.GroupBox()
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
        Me.grbNavigationSpeedCopy = New System.Windows.Forms.GroupBox()
        Me.grbNaviBasicSpeedCopy = New System.Windows.Forms.GroupBox()
        Me.trkNavigationSpeedCopy = New System.Windows.Forms.TrackBar()
        Me.lblNaviAccuracyMeasurementCopy = New System.Windows.Forms.Label()
        Me.lblNaviSpeedAccuracyCopy = New System.Windows.Forms.Label()
        Me.cmbNaviAccuracyCopy = New System.Windows.Forms.ComboBox()
        Me.grbNaviDetailsCopy = New System.Windows.Forms.GroupBox()
        Me.lblNaviSpeedCopy = New System.Windows.Forms.Label()
        Me.txtNavigationSpeedDescriptionCopy = New System.Windows.Forms.TextBox()
        Me.lblNaviSpeedScaleMeasurementCopy = New System.Windows.Forms.Label()
        Me.cmbNaviSpeedCopy = New System.Windows.Forms.ComboBox()
        Me.lblNaviSpeedScaleCopy = New System.Windows.Forms.Label()
        Me.cmbNaviSpeedScaleCopy = New System.Windows.Forms.ComboBox()
        Me.lblNaviSpeedMeasurementCopy = New System.Windows.Forms.Label()
        Me.btnPlayOrPause = New System.Windows.Forms.Button()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.grbNavigationSpeed.SuspendLayout()
        Me.grbNaviBasicSpeed.SuspendLayout()
        CType(Me.trkNavigationSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbNaviDetails.SuspendLayout()
        Me.grbNavigationSpeedCopy.SuspendLayout()
        Me.grbNaviBasicSpeedCopy.SuspendLayout()
        CType(Me.trkNavigationSpeedCopy, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbNaviDetailsCopy.SuspendLayout()
        Me.SuspendLayout()
        '
        'grbNavigationSpeed
        '
        Me.grbNavigationSpeed.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grbNavigationSpeed.Controls.Add(Me.grbNaviBasicSpeed)
        Me.grbNavigationSpeed.Controls.Add(Me.grbNaviDetails)
        Me.grbNavigationSpeed.Controls.Add(Me.grbNavigationSpeedCopy)
        Me.grbNavigationSpeed.Location = New System.Drawing.Point(12, 12)
        Me.grbNavigationSpeed.Name = "grbNavigationSpeed"
        Me.grbNavigationSpeed.Size = New System.Drawing.Size(401, 331)
        Me.grbNavigationSpeed.TabIndex = 0
        Me.grbNavigationSpeed.TabStop = False
        Me.grbNavigationSpeed.Text = "Navigation Speed"
        '
        'grbNaviBasicSpeed
        '
        Me.grbNaviBasicSpeed.Controls.Add(Me.trkNavigationSpeed)
        Me.grbNaviBasicSpeed.Controls.Add(Me.lblNaviAccuracyMeasurement)
        Me.grbNaviBasicSpeed.Controls.Add(Me.lblNaviSpeedAccuracy)
        Me.grbNaviBasicSpeed.Controls.Add(Me.cmbNaviAccuracy)
        Me.grbNaviBasicSpeed.Location = New System.Drawing.Point(6, 19)
        Me.grbNaviBasicSpeed.Name = "grbNaviBasicSpeed"
        Me.grbNaviBasicSpeed.Size = New System.Drawing.Size(389, 96)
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
        Me.trkNavigationSpeed.Size = New System.Drawing.Size(377, 45)
        Me.trkNavigationSpeed.TabIndex = 0
        '
        'lblNaviAccuracyMeasurement
        '
        Me.lblNaviAccuracyMeasurement.AutoSize = True
        Me.lblNaviAccuracyMeasurement.Location = New System.Drawing.Point(231, 67)
        Me.lblNaviAccuracyMeasurement.Name = "lblNaviAccuracyMeasurement"
        Me.lblNaviAccuracyMeasurement.Size = New System.Drawing.Size(80, 13)
        Me.lblNaviAccuracyMeasurement.TabIndex = 12
        Me.lblNaviAccuracyMeasurement.Text = "(1/100 second)"
        '
        'lblNaviSpeedAccuracy
        '
        Me.lblNaviSpeedAccuracy.AutoSize = True
        Me.lblNaviSpeedAccuracy.Location = New System.Drawing.Point(46, 67)
        Me.lblNaviSpeedAccuracy.Name = "lblNaviSpeedAccuracy"
        Me.lblNaviSpeedAccuracy.Size = New System.Drawing.Size(52, 13)
        Me.lblNaviSpeedAccuracy.TabIndex = 10
        Me.lblNaviSpeedAccuracy.Text = "Accuracy"
        '
        'cmbNaviAccuracy
        '
        Me.cmbNaviAccuracy.FormattingEnabled = True
        Me.cmbNaviAccuracy.Location = New System.Drawing.Point(104, 64)
        Me.cmbNaviAccuracy.Name = "cmbNaviAccuracy"
        Me.cmbNaviAccuracy.Size = New System.Drawing.Size(121, 21)
        Me.cmbNaviAccuracy.TabIndex = 11
        '
        'grbNaviDetails
        '
        Me.grbNaviDetails.Controls.Add(Me.lblNaviSpeed)
        Me.grbNaviDetails.Controls.Add(Me.txtNavigationSpeedDescription)
        Me.grbNaviDetails.Controls.Add(Me.lblNaviSpeedScaleMeasurement)
        Me.grbNaviDetails.Controls.Add(Me.cmbNaviSpeed)
        Me.grbNaviDetails.Controls.Add(Me.lblNaviSpeedScale)
        Me.grbNaviDetails.Controls.Add(Me.cmbNaviSpeedScale)
        Me.grbNaviDetails.Controls.Add(Me.lblNaviSpeedMeasurement)
        Me.grbNaviDetails.Location = New System.Drawing.Point(6, 121)
        Me.grbNaviDetails.Name = "grbNaviDetails"
        Me.grbNaviDetails.Size = New System.Drawing.Size(389, 204)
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
        Me.txtNavigationSpeedDescription.Size = New System.Drawing.Size(374, 125)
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
        'grbNavigationSpeedCopy
        '
        Me.grbNavigationSpeedCopy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grbNavigationSpeedCopy.Controls.Add(Me.grbNaviBasicSpeedCopy)
        Me.grbNavigationSpeedCopy.Controls.Add(Me.grbNaviDetailsCopy)
        Me.grbNavigationSpeedCopy.Location = New System.Drawing.Point(0, 0)
        Me.grbNavigationSpeedCopy.Name = "grbNavigationSpeedCopy"
        Me.grbNavigationSpeedCopy.Size = New System.Drawing.Size(401, 331)
        Me.grbNavigationSpeedCopy.TabIndex = 0
        Me.grbNavigationSpeedCopy.TabStop = False
        Me.grbNavigationSpeedCopy.Text = "Navigation Speed"
        Me.grbNavigationSpeedCopy.Visible = False
        '
        'grbNaviBasicSpeedCopy
        '
        Me.grbNaviBasicSpeedCopy.Controls.Add(Me.trkNavigationSpeedCopy)
        Me.grbNaviBasicSpeedCopy.Controls.Add(Me.lblNaviAccuracyMeasurementCopy)
        Me.grbNaviBasicSpeedCopy.Controls.Add(Me.lblNaviSpeedAccuracyCopy)
        Me.grbNaviBasicSpeedCopy.Controls.Add(Me.cmbNaviAccuracyCopy)
        Me.grbNaviBasicSpeedCopy.Location = New System.Drawing.Point(6, 19)
        Me.grbNaviBasicSpeedCopy.Name = "grbNaviBasicSpeedCopy"
        Me.grbNaviBasicSpeedCopy.Size = New System.Drawing.Size(389, 96)
        Me.grbNaviBasicSpeedCopy.TabIndex = 13
        Me.grbNaviBasicSpeedCopy.TabStop = False
        Me.grbNaviBasicSpeedCopy.Text = "Basic Speed"
        '
        'trkNavigationSpeedCopy
        '
        Me.trkNavigationSpeedCopy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trkNavigationSpeedCopy.Location = New System.Drawing.Point(6, 19)
        Me.trkNavigationSpeedCopy.Name = "trkNavigationSpeedCopy"
        Me.trkNavigationSpeedCopy.Size = New System.Drawing.Size(377, 45)
        Me.trkNavigationSpeedCopy.TabIndex = 0
        '
        'lblNaviAccuracyMeasurementCopy
        '
        Me.lblNaviAccuracyMeasurementCopy.AutoSize = True
        Me.lblNaviAccuracyMeasurementCopy.Location = New System.Drawing.Point(231, 67)
        Me.lblNaviAccuracyMeasurementCopy.Name = "lblNaviAccuracyMeasurementCopy"
        Me.lblNaviAccuracyMeasurementCopy.Size = New System.Drawing.Size(80, 13)
        Me.lblNaviAccuracyMeasurementCopy.TabIndex = 12
        Me.lblNaviAccuracyMeasurementCopy.Text = "(1/100 second)"
        '
        'lblNaviSpeedAccuracyCopy
        '
        Me.lblNaviSpeedAccuracyCopy.AutoSize = True
        Me.lblNaviSpeedAccuracyCopy.Location = New System.Drawing.Point(46, 67)
        Me.lblNaviSpeedAccuracyCopy.Name = "lblNaviSpeedAccuracyCopy"
        Me.lblNaviSpeedAccuracyCopy.Size = New System.Drawing.Size(52, 13)
        Me.lblNaviSpeedAccuracyCopy.TabIndex = 10
        Me.lblNaviSpeedAccuracyCopy.Text = "Accuracy"
        '
        'cmbNaviAccuracyCopy
        '
        Me.cmbNaviAccuracyCopy.FormattingEnabled = True
        Me.cmbNaviAccuracyCopy.Location = New System.Drawing.Point(104, 64)
        Me.cmbNaviAccuracyCopy.Name = "cmbNaviAccuracyCopy"
        Me.cmbNaviAccuracyCopy.Size = New System.Drawing.Size(121, 21)
        Me.cmbNaviAccuracyCopy.TabIndex = 11
        '
        'grbNaviDetailsCopy
        '
        Me.grbNaviDetailsCopy.Controls.Add(Me.lblNaviSpeedCopy)
        Me.grbNaviDetailsCopy.Controls.Add(Me.txtNavigationSpeedDescriptionCopy)
        Me.grbNaviDetailsCopy.Controls.Add(Me.lblNaviSpeedScaleMeasurementCopy)
        Me.grbNaviDetailsCopy.Controls.Add(Me.cmbNaviSpeedCopy)
        Me.grbNaviDetailsCopy.Controls.Add(Me.lblNaviSpeedScaleCopy)
        Me.grbNaviDetailsCopy.Controls.Add(Me.cmbNaviSpeedScaleCopy)
        Me.grbNaviDetailsCopy.Controls.Add(Me.lblNaviSpeedMeasurementCopy)
        Me.grbNaviDetailsCopy.Location = New System.Drawing.Point(6, 121)
        Me.grbNaviDetailsCopy.Name = "grbNaviDetailsCopy"
        Me.grbNaviDetailsCopy.Size = New System.Drawing.Size(389, 204)
        Me.grbNaviDetailsCopy.TabIndex = 14
        Me.grbNaviDetailsCopy.TabStop = False
        Me.grbNaviDetailsCopy.Text = "Details"
        '
        'lblNaviSpeedCopy
        '
        Me.lblNaviSpeedCopy.AutoSize = True
        Me.lblNaviSpeedCopy.Location = New System.Drawing.Point(6, 22)
        Me.lblNaviSpeedCopy.Name = "lblNaviSpeedCopy"
        Me.lblNaviSpeedCopy.Size = New System.Drawing.Size(92, 13)
        Me.lblNaviSpeedCopy.TabIndex = 1
        Me.lblNaviSpeedCopy.Text = "Navigation Speed"
        '
        'txtNavigationSpeedDescriptionCopy
        '
        Me.txtNavigationSpeedDescriptionCopy.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNavigationSpeedDescriptionCopy.BackColor = System.Drawing.SystemColors.Control
        Me.txtNavigationSpeedDescriptionCopy.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtNavigationSpeedDescriptionCopy.Location = New System.Drawing.Point(9, 73)
        Me.txtNavigationSpeedDescriptionCopy.Multiline = True
        Me.txtNavigationSpeedDescriptionCopy.Name = "txtNavigationSpeedDescriptionCopy"
        Me.txtNavigationSpeedDescriptionCopy.ReadOnly = True
        Me.txtNavigationSpeedDescriptionCopy.Size = New System.Drawing.Size(374, 125)
        Me.txtNavigationSpeedDescriptionCopy.TabIndex = 6
        '
        'lblNaviSpeedScaleMeasurementCopy
        '
        Me.lblNaviSpeedScaleMeasurementCopy.AutoSize = True
        Me.lblNaviSpeedScaleMeasurementCopy.Location = New System.Drawing.Point(230, 49)
        Me.lblNaviSpeedScaleMeasurementCopy.Name = "lblNaviSpeedScaleMeasurementCopy"
        Me.lblNaviSpeedScaleMeasurementCopy.Size = New System.Drawing.Size(31, 13)
        Me.lblNaviSpeedScaleMeasurementCopy.TabIndex = 9
        Me.lblNaviSpeedScaleMeasurementCopy.Text = "times"
        '
        'cmbNaviSpeedCopy
        '
        Me.cmbNaviSpeedCopy.FormattingEnabled = True
        Me.cmbNaviSpeedCopy.Location = New System.Drawing.Point(104, 19)
        Me.cmbNaviSpeedCopy.Name = "cmbNaviSpeedCopy"
        Me.cmbNaviSpeedCopy.Size = New System.Drawing.Size(120, 21)
        Me.cmbNaviSpeedCopy.TabIndex = 5
        Me.cmbNaviSpeedCopy.Text = "5"
        '
        'lblNaviSpeedScaleCopy
        '
        Me.lblNaviSpeedScaleCopy.AutoSize = True
        Me.lblNaviSpeedScaleCopy.Location = New System.Drawing.Point(6, 49)
        Me.lblNaviSpeedScaleCopy.Name = "lblNaviSpeedScaleCopy"
        Me.lblNaviSpeedScaleCopy.Size = New System.Drawing.Size(93, 13)
        Me.lblNaviSpeedScaleCopy.TabIndex = 7
        Me.lblNaviSpeedScaleCopy.Text = "Acceleration Fator"
        '
        'cmbNaviSpeedScaleCopy
        '
        Me.cmbNaviSpeedScaleCopy.FormattingEnabled = True
        Me.cmbNaviSpeedScaleCopy.Location = New System.Drawing.Point(103, 46)
        Me.cmbNaviSpeedScaleCopy.Name = "cmbNaviSpeedScaleCopy"
        Me.cmbNaviSpeedScaleCopy.Size = New System.Drawing.Size(121, 21)
        Me.cmbNaviSpeedScaleCopy.TabIndex = 8
        '
        'lblNaviSpeedMeasurementCopy
        '
        Me.lblNaviSpeedMeasurementCopy.AutoSize = True
        Me.lblNaviSpeedMeasurementCopy.Location = New System.Drawing.Point(230, 22)
        Me.lblNaviSpeedMeasurementCopy.Name = "lblNaviSpeedMeasurementCopy"
        Me.lblNaviSpeedMeasurementCopy.Size = New System.Drawing.Size(47, 13)
        Me.lblNaviSpeedMeasurementCopy.TabIndex = 4
        Me.lblNaviSpeedMeasurementCopy.Text = "seconds"
        '
        'btnPlayOrPause
        '
        Me.btnPlayOrPause.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPlayOrPause.Location = New System.Drawing.Point(176, 358)
        Me.btnPlayOrPause.Name = "btnPlayOrPause"
        Me.btnPlayOrPause.Size = New System.Drawing.Size(75, 23)
        Me.btnPlayOrPause.TabIndex = 1
        Me.btnPlayOrPause.Text = "Play"
        Me.btnPlayOrPause.UseVisualStyleBackColor = True
        '
        'btnReset
        '
        Me.btnReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnReset.Location = New System.Drawing.Point(257, 358)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(75, 23)
        Me.btnReset.TabIndex = 2
        Me.btnReset.Text = "Reset"
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(338, 358)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'frmNavigation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(425, 393)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.btnPlayOrPause)
        Me.Controls.Add(Me.grbNavigationSpeed)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmNavigation"
        Me.Text = "Adjust Navigation Speed"
        Me.grbNavigationSpeed.ResumeLayout(False)
        Me.grbNaviBasicSpeed.ResumeLayout(False)
        Me.grbNaviBasicSpeed.PerformLayout()
        CType(Me.trkNavigationSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbNaviDetails.ResumeLayout(False)
        Me.grbNaviDetails.PerformLayout()
        Me.grbNavigationSpeedCopy.ResumeLayout(False)
        Me.grbNaviBasicSpeedCopy.ResumeLayout(False)
        Me.grbNaviBasicSpeedCopy.PerformLayout()
        CType(Me.trkNavigationSpeedCopy, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbNaviDetailsCopy.ResumeLayout(False)
        Me.grbNaviDetailsCopy.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnPlayOrPause As System.Windows.Forms.Button
    Private WithEvents grbNavigationSpeed As System.Windows.Forms.GroupBox
    Private WithEvents trkNavigationSpeed As System.Windows.Forms.TrackBar
    Private WithEvents lblNaviSpeed As System.Windows.Forms.Label
    Private WithEvents lblNaviSpeedMeasurement As System.Windows.Forms.Label
    Private WithEvents btnReset As System.Windows.Forms.Button
    Private WithEvents btnClose As System.Windows.Forms.Button
    Private WithEvents cmbNaviSpeed As System.Windows.Forms.ComboBox
    Private WithEvents txtNavigationSpeedDescription As System.Windows.Forms.TextBox
    Private WithEvents lblNaviSpeedScale As System.Windows.Forms.Label
    Private WithEvents cmbNaviSpeedScale As System.Windows.Forms.ComboBox
    Private WithEvents lblNaviSpeedScaleMeasurement As System.Windows.Forms.Label
    Private WithEvents lblNaviSpeedAccuracy As System.Windows.Forms.Label
    Private WithEvents grbNaviBasicSpeed As System.Windows.Forms.GroupBox
    Private WithEvents lblNaviAccuracyMeasurement As System.Windows.Forms.Label
    Private WithEvents cmbNaviAccuracy As System.Windows.Forms.ComboBox
    Private WithEvents grbNaviDetails As System.Windows.Forms.GroupBox
    Private WithEvents grbNavigationSpeedCopy As System.Windows.Forms.GroupBox
    Private WithEvents grbNaviBasicSpeedCopy As System.Windows.Forms.GroupBox
    Private WithEvents trkNavigationSpeedCopy As System.Windows.Forms.TrackBar
    Private WithEvents lblNaviAccuracyMeasurementCopy As System.Windows.Forms.Label
    Private WithEvents lblNaviSpeedAccuracyCopy As System.Windows.Forms.Label
    Private WithEvents cmbNaviAccuracyCopy As System.Windows.Forms.ComboBox
    Private WithEvents grbNaviDetailsCopy As System.Windows.Forms.GroupBox
    Private WithEvents lblNaviSpeedCopy As System.Windows.Forms.Label
    Private WithEvents txtNavigationSpeedDescriptionCopy As System.Windows.Forms.TextBox
    Private WithEvents lblNaviSpeedScaleMeasurementCopy As System.Windows.Forms.Label
    Private WithEvents cmbNaviSpeedCopy As System.Windows.Forms.ComboBox
    Private WithEvents lblNaviSpeedScaleCopy As System.Windows.Forms.Label
    Private WithEvents cmbNaviSpeedScaleCopy As System.Windows.Forms.ComboBox
    Private WithEvents lblNaviSpeedMeasurementCopy As System.Windows.Forms.Label
End Class
