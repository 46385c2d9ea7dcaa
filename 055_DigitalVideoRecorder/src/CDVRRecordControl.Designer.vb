Partial Class CDVRRecordControl
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            LnLog("CDVRRecordControl.Disposing...")
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            Me.DisposeSBERenderGraph()
            DisposeTimers()
        End If
        RemoveHandler tunerInputComboBoxUC.TunerComboBoxAccessDenied, AddressOf OnTunerComboBoxAccessDenied

        RemoveHandler CDVRMultipleCaptureDevices.LowHDSpaceEvent, AddressOf OnLowHDSpaceEvent
        RemoveHandler CDVRMultipleCaptureDevices.DVBTChannelScanInit, AddressOf OnEventDVBTChannelScanInit

        MyBase.Dispose(disposing)
    End Sub

    Private WithEvents PreviewHost As System.Windows.Forms.Panel
    Private WithEvents muteLabel As System.Windows.Forms.Label
    Friend WithEvents muteSoundCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents previewPanel As System.Windows.Forms.Panel
    Private WithEvents secondLimitUnitLabel As System.Windows.Forms.Label
    Private WithEvents progressHourLabel As System.Windows.Forms.Label
    Private WithEvents progressMinuteLabel As System.Windows.Forms.Label
    Private WithEvents Label13 As System.Windows.Forms.Label
    Private WithEvents Label14 As System.Windows.Forms.Label
    Private WithEvents progressSecondLabel As System.Windows.Forms.Label
    Private WithEvents slashLabel As System.Windows.Forms.Label
    Private WithEvents progressSecondLimitLabel As System.Windows.Forms.Label
    Private WithEvents minuteLimitUnitLabel As System.Windows.Forms.Label
    Private WithEvents hourLimitUnitLabel As System.Windows.Forms.Label
    Private WithEvents progressMinuteLimitLabel As System.Windows.Forms.Label
    Private WithEvents progressHourLimitLabel As System.Windows.Forms.Label
    Private WithEvents Label11 As System.Windows.Forms.Label
    Private WithEvents statusLabel As System.Windows.Forms.Label
    Private WithEvents Label10 As System.Windows.Forms.Label
    Private WithEvents configStatusLabel As System.Windows.Forms.Label
    Private WithEvents PictureBox1 As System.Windows.Forms.PictureBox

    Private WithEvents manualRecordingGroupBox As System.Windows.Forms.GroupBox
    Private WithEvents stopManualRecordButton As DVRButton
    Private WithEvents startManualRecordButton As DVRButton
    Private WithEvents scheduledRecordingGroupBox As System.Windows.Forms.GroupBox
    Private WithEvents newScheduleItemButton As DVRButton
    Friend WithEvents scheduledItemListView As DVRListView
    Private WithEvents stopScheduledRecordingButton As DVRButton
    Private WithEvents startDateTimeColumnHeader As System.Windows.Forms.ColumnHeader
    Private WithEvents manualRecordingTimer As System.Windows.Forms.Timer
    Friend WithEvents topGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents sbeRenderRefreshButton As DVRButton
    Friend WithEvents dvbtChannelScanButton As DVRButton
    Private components As System.ComponentModel.IContainer
    Friend WithEvents tunerInputComboBoxUC As DVRComboBoxUserControl

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CDVRRecordControl))
        Me.manualRecordingGroupBox = New System.Windows.Forms.GroupBox()
        Me.stopManualRecordButton = New DigitalVideoRecorder.DVRButton()
        Me.startManualRecordButton = New DigitalVideoRecorder.DVRButton()
        Me.scheduledRecordingGroupBox = New System.Windows.Forms.GroupBox()
        Me.newScheduleItemButton = New DigitalVideoRecorder.DVRButton()
        Me.scheduledItemListView = New DigitalVideoRecorder.DVRListView()
        Me.startDateTimeColumnHeader = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.stopScheduledRecordingButton = New DigitalVideoRecorder.DVRButton()
        Me.manualRecordingTimer = New System.Windows.Forms.Timer(Me.components)
        Me.PreviewHost = New System.Windows.Forms.Panel()
        Me.muteLabel = New System.Windows.Forms.Label()
        Me.muteSoundCheckBox = New System.Windows.Forms.CheckBox()
        Me.previewPanel = New System.Windows.Forms.Panel()
        Me.secondLimitUnitLabel = New System.Windows.Forms.Label()
        Me.progressHourLabel = New System.Windows.Forms.Label()
        Me.progressMinuteLabel = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.progressSecondLabel = New System.Windows.Forms.Label()
        Me.slashLabel = New System.Windows.Forms.Label()
        Me.progressSecondLimitLabel = New System.Windows.Forms.Label()
        Me.minuteLimitUnitLabel = New System.Windows.Forms.Label()
        Me.hourLimitUnitLabel = New System.Windows.Forms.Label()
        Me.progressMinuteLimitLabel = New System.Windows.Forms.Label()
        Me.progressHourLimitLabel = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.statusLabel = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.configStatusLabel = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.topGroupBox = New System.Windows.Forms.GroupBox()
        Me.tunerInputComboBoxUC = New DigitalVideoRecorder.DVRComboBoxUserControl()
        Me.sbeRenderRefreshButton = New DigitalVideoRecorder.DVRButton()
        Me.dvbtChannelScanButton = New DigitalVideoRecorder.DVRButton()
        Me.manualRecordingGroupBox.SuspendLayout()
        Me.scheduledRecordingGroupBox.SuspendLayout()
        Me.PreviewHost.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.topGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'manualRecordingGroupBox
        '
        Me.manualRecordingGroupBox.Controls.Add(Me.stopManualRecordButton)
        Me.manualRecordingGroupBox.Controls.Add(Me.startManualRecordButton)
        Me.manualRecordingGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.manualRecordingGroupBox.Location = New System.Drawing.Point(462, 73)
        Me.manualRecordingGroupBox.Name = "manualRecordingGroupBox"
        Me.manualRecordingGroupBox.Size = New System.Drawing.Size(328, 56)
        Me.manualRecordingGroupBox.TabIndex = 45
        Me.manualRecordingGroupBox.TabStop = False
        Me.manualRecordingGroupBox.Text = "Manual Recording"
        '
        'stopManualRecordButton
        '
        Me.stopManualRecordButton.BackgroundImage = My.Resources.Resources.button_136x24
        Me.stopManualRecordButton.BackgroundImageDisabled = Nothing
        Me.stopManualRecordButton.BackgroundImageEnabled = Nothing
        Me.stopManualRecordButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.stopManualRecordButton.Enabled = False
        Me.stopManualRecordButton.FlatAppearance.BorderSize = 0
        Me.stopManualRecordButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.stopManualRecordButton.Location = New System.Drawing.Point(180, 21)
        Me.stopManualRecordButton.Name = "stopManualRecordButton"
        Me.stopManualRecordButton.Size = New System.Drawing.Size(136, 24)
        Me.stopManualRecordButton.TabIndex = 4
        Me.stopManualRecordButton.Text = "Stop"
        Me.stopManualRecordButton.TextToDraw = ""
        '
        'startManualRecordButton
        '
        Me.startManualRecordButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.startManualRecordButton.BackgroundImage = My.Resources.Resources.button_136x24
        Me.startManualRecordButton.BackgroundImageDisabled = Nothing
        Me.startManualRecordButton.BackgroundImageEnabled = Nothing
        Me.startManualRecordButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.startManualRecordButton.FlatAppearance.BorderSize = 0
        Me.startManualRecordButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.startManualRecordButton.Location = New System.Drawing.Point(12, 21)
        Me.startManualRecordButton.Name = "startManualRecordButton"
        Me.startManualRecordButton.Size = New System.Drawing.Size(136, 24)
        Me.startManualRecordButton.TabIndex = 3
        Me.startManualRecordButton.Text = "Start"
        Me.startManualRecordButton.TextToDraw = ""
        Me.startManualRecordButton.UseVisualStyleBackColor = False
        '
        'scheduledRecordingGroupBox
        '
        Me.scheduledRecordingGroupBox.Controls.Add(Me.newScheduleItemButton)
        Me.scheduledRecordingGroupBox.Controls.Add(Me.scheduledItemListView)
        Me.scheduledRecordingGroupBox.Controls.Add(Me.stopScheduledRecordingButton)
        Me.scheduledRecordingGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.scheduledRecordingGroupBox.Location = New System.Drawing.Point(462, 140)
        Me.scheduledRecordingGroupBox.Name = "scheduledRecordingGroupBox"
        Me.scheduledRecordingGroupBox.Size = New System.Drawing.Size(328, 218)
        Me.scheduledRecordingGroupBox.TabIndex = 47
        Me.scheduledRecordingGroupBox.TabStop = False
        Me.scheduledRecordingGroupBox.Text = "Scheduled Recording"
        '
        'newScheduleItemButton
        '
        Me.newScheduleItemButton.BackgroundImage = My.Resources.Resources.button_136x24
        Me.newScheduleItemButton.BackgroundImageDisabled = Nothing
        Me.newScheduleItemButton.BackgroundImageEnabled = Nothing
        Me.newScheduleItemButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.newScheduleItemButton.FlatAppearance.BorderSize = 0
        Me.newScheduleItemButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.newScheduleItemButton.Location = New System.Drawing.Point(180, 185)
        Me.newScheduleItemButton.Name = "newScheduleItemButton"
        Me.newScheduleItemButton.Size = New System.Drawing.Size(136, 24)
        Me.newScheduleItemButton.TabIndex = 7
        Me.newScheduleItemButton.Text = "Add Schedule Item"
        Me.newScheduleItemButton.TextToDraw = ""
        '
        'scheduledItemListView
        '
        Me.scheduledItemListView.BackColor = System.Drawing.Color.White
        Me.scheduledItemListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.startDateTimeColumnHeader})
        Me.scheduledItemListView.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.scheduledItemListView.FullRowSelect = True
        Me.scheduledItemListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.scheduledItemListView.Location = New System.Drawing.Point(12, 18)
        Me.scheduledItemListView.Name = "scheduledItemListView"
        Me.scheduledItemListView.Size = New System.Drawing.Size(304, 160)
        Me.scheduledItemListView.TabIndex = 5
        Me.scheduledItemListView.UseCompatibleStateImageBehavior = False
        Me.scheduledItemListView.View = System.Windows.Forms.View.Details
        '
        'startDateTimeColumnHeader
        '
        Me.startDateTimeColumnHeader.Text = "StartDateTime"
        Me.startDateTimeColumnHeader.Width = 275
        '
        'stopScheduledRecordingButton
        '
        Me.stopScheduledRecordingButton.BackgroundImage = My.Resources.Resources.button_136x24
        Me.stopScheduledRecordingButton.BackgroundImageDisabled = Nothing
        Me.stopScheduledRecordingButton.BackgroundImageEnabled = Nothing
        Me.stopScheduledRecordingButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.stopScheduledRecordingButton.FlatAppearance.BorderSize = 0
        Me.stopScheduledRecordingButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.stopScheduledRecordingButton.Location = New System.Drawing.Point(12, 186)
        Me.stopScheduledRecordingButton.Name = "stopScheduledRecordingButton"
        Me.stopScheduledRecordingButton.Size = New System.Drawing.Size(136, 24)
        Me.stopScheduledRecordingButton.TabIndex = 6
        Me.stopScheduledRecordingButton.Text = "Stop Recording"
        Me.stopScheduledRecordingButton.TextToDraw = ""
        Me.stopScheduledRecordingButton.Visible = False
        '
        'manualRecordingTimer
        '
        Me.manualRecordingTimer.Interval = 1000
        '
        'PreviewHost
        '
        Me.PreviewHost.Controls.Add(Me.muteLabel)
        Me.PreviewHost.Controls.Add(Me.muteSoundCheckBox)
        Me.PreviewHost.Controls.Add(Me.previewPanel)
        Me.PreviewHost.Controls.Add(Me.secondLimitUnitLabel)
        Me.PreviewHost.Controls.Add(Me.progressHourLabel)
        Me.PreviewHost.Controls.Add(Me.progressMinuteLabel)
        Me.PreviewHost.Controls.Add(Me.Label13)
        Me.PreviewHost.Controls.Add(Me.Label14)
        Me.PreviewHost.Controls.Add(Me.progressSecondLabel)
        Me.PreviewHost.Controls.Add(Me.slashLabel)
        Me.PreviewHost.Controls.Add(Me.progressSecondLimitLabel)
        Me.PreviewHost.Controls.Add(Me.minuteLimitUnitLabel)
        Me.PreviewHost.Controls.Add(Me.hourLimitUnitLabel)
        Me.PreviewHost.Controls.Add(Me.progressMinuteLimitLabel)
        Me.PreviewHost.Controls.Add(Me.progressHourLimitLabel)
        Me.PreviewHost.Controls.Add(Me.Label11)
        Me.PreviewHost.Controls.Add(Me.statusLabel)
        Me.PreviewHost.Controls.Add(Me.Label10)
        Me.PreviewHost.Controls.Add(Me.configStatusLabel)
        Me.PreviewHost.Controls.Add(Me.PictureBox1)
        Me.PreviewHost.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PreviewHost.Location = New System.Drawing.Point(3, 73)
        Me.PreviewHost.Name = "PreviewHost"
        Me.PreviewHost.Size = New System.Drawing.Size(449, 297)
        Me.PreviewHost.TabIndex = 48
        '
        'muteLabel
        '
        Me.muteLabel.BackColor = System.Drawing.Color.Black
        Me.muteLabel.ForeColor = System.Drawing.Color.White
        Me.muteLabel.Location = New System.Drawing.Point(397, 249)
        Me.muteLabel.Name = "muteLabel"
        Me.muteLabel.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.muteLabel.Size = New System.Drawing.Size(36, 20)
        Me.muteLabel.TabIndex = 87
        Me.muteLabel.Text = "Mute"
        Me.muteLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.muteLabel.Visible = False
        '
        'muteSoundCheckBox
        '
        Me.muteSoundCheckBox.BackColor = System.Drawing.Color.Black
        Me.muteSoundCheckBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.muteSoundCheckBox.ForeColor = System.Drawing.Color.White
        Me.muteSoundCheckBox.Location = New System.Drawing.Point(380, 252)
        Me.muteSoundCheckBox.Name = "muteSoundCheckBox"
        Me.muteSoundCheckBox.Size = New System.Drawing.Size(13, 13)
        Me.muteSoundCheckBox.TabIndex = 86
        Me.muteSoundCheckBox.UseVisualStyleBackColor = False
        Me.muteSoundCheckBox.Visible = False
        '
        'previewPanel
        '
        Me.previewPanel.BackColor = System.Drawing.Color.Black
        Me.previewPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.previewPanel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.previewPanel.Location = New System.Drawing.Point(10, 3)
        Me.previewPanel.Name = "previewPanel"
        Me.previewPanel.Size = New System.Drawing.Size(426, 240)
        Me.previewPanel.TabIndex = 85
        '
        'secondLimitUnitLabel
        '
        Me.secondLimitUnitLabel.BackColor = System.Drawing.Color.Black
        Me.secondLimitUnitLabel.ForeColor = System.Drawing.Color.White
        Me.secondLimitUnitLabel.Location = New System.Drawing.Point(419, 268)
        Me.secondLimitUnitLabel.Name = "secondLimitUnitLabel"
        Me.secondLimitUnitLabel.Size = New System.Drawing.Size(8, 20)
        Me.secondLimitUnitLabel.TabIndex = 82
        Me.secondLimitUnitLabel.Text = "s"
        Me.secondLimitUnitLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'progressHourLabel
        '
        Me.progressHourLabel.BackColor = System.Drawing.Color.Black
        Me.progressHourLabel.ForeColor = System.Drawing.Color.White
        Me.progressHourLabel.Location = New System.Drawing.Point(219, 268)
        Me.progressHourLabel.Name = "progressHourLabel"
        Me.progressHourLabel.Size = New System.Drawing.Size(24, 20)
        Me.progressHourLabel.TabIndex = 70
        Me.progressHourLabel.Text = "00"
        Me.progressHourLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'progressMinuteLabel
        '
        Me.progressMinuteLabel.BackColor = System.Drawing.Color.Black
        Me.progressMinuteLabel.ForeColor = System.Drawing.Color.White
        Me.progressMinuteLabel.Location = New System.Drawing.Point(251, 268)
        Me.progressMinuteLabel.Name = "progressMinuteLabel"
        Me.progressMinuteLabel.Size = New System.Drawing.Size(24, 20)
        Me.progressMinuteLabel.TabIndex = 71
        Me.progressMinuteLabel.Text = "00"
        Me.progressMinuteLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label13
        '
        Me.Label13.BackColor = System.Drawing.Color.Black
        Me.Label13.ForeColor = System.Drawing.Color.White
        Me.Label13.Location = New System.Drawing.Point(243, 268)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(8, 20)
        Me.Label13.TabIndex = 72
        Me.Label13.Text = "h"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.Color.Black
        Me.Label14.ForeColor = System.Drawing.Color.White
        Me.Label14.Location = New System.Drawing.Point(275, 268)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(8, 20)
        Me.Label14.TabIndex = 73
        Me.Label14.Text = "m"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'progressSecondLabel
        '
        Me.progressSecondLabel.BackColor = System.Drawing.Color.Black
        Me.progressSecondLabel.ForeColor = System.Drawing.Color.White
        Me.progressSecondLabel.Location = New System.Drawing.Point(283, 268)
        Me.progressSecondLabel.Name = "progressSecondLabel"
        Me.progressSecondLabel.Size = New System.Drawing.Size(24, 20)
        Me.progressSecondLabel.TabIndex = 74
        Me.progressSecondLabel.Text = "00"
        Me.progressSecondLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'slashLabel
        '
        Me.slashLabel.BackColor = System.Drawing.Color.Black
        Me.slashLabel.ForeColor = System.Drawing.Color.White
        Me.slashLabel.Location = New System.Drawing.Point(315, 268)
        Me.slashLabel.Name = "slashLabel"
        Me.slashLabel.Size = New System.Drawing.Size(16, 20)
        Me.slashLabel.TabIndex = 75
        Me.slashLabel.Text = "/"
        Me.slashLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'progressSecondLimitLabel
        '
        Me.progressSecondLimitLabel.BackColor = System.Drawing.Color.Black
        Me.progressSecondLimitLabel.ForeColor = System.Drawing.Color.White
        Me.progressSecondLimitLabel.Location = New System.Drawing.Point(395, 268)
        Me.progressSecondLimitLabel.Name = "progressSecondLimitLabel"
        Me.progressSecondLimitLabel.Size = New System.Drawing.Size(24, 20)
        Me.progressSecondLimitLabel.TabIndex = 80
        Me.progressSecondLimitLabel.Text = "00"
        Me.progressSecondLimitLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'minuteLimitUnitLabel
        '
        Me.minuteLimitUnitLabel.BackColor = System.Drawing.Color.Black
        Me.minuteLimitUnitLabel.ForeColor = System.Drawing.Color.White
        Me.minuteLimitUnitLabel.Location = New System.Drawing.Point(387, 268)
        Me.minuteLimitUnitLabel.Name = "minuteLimitUnitLabel"
        Me.minuteLimitUnitLabel.Size = New System.Drawing.Size(8, 20)
        Me.minuteLimitUnitLabel.TabIndex = 79
        Me.minuteLimitUnitLabel.Text = "m"
        Me.minuteLimitUnitLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'hourLimitUnitLabel
        '
        Me.hourLimitUnitLabel.BackColor = System.Drawing.Color.Black
        Me.hourLimitUnitLabel.ForeColor = System.Drawing.Color.White
        Me.hourLimitUnitLabel.Location = New System.Drawing.Point(355, 268)
        Me.hourLimitUnitLabel.Name = "hourLimitUnitLabel"
        Me.hourLimitUnitLabel.Size = New System.Drawing.Size(8, 20)
        Me.hourLimitUnitLabel.TabIndex = 78
        Me.hourLimitUnitLabel.Text = "h"
        Me.hourLimitUnitLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'progressMinuteLimitLabel
        '
        Me.progressMinuteLimitLabel.BackColor = System.Drawing.Color.Black
        Me.progressMinuteLimitLabel.ForeColor = System.Drawing.Color.White
        Me.progressMinuteLimitLabel.Location = New System.Drawing.Point(363, 268)
        Me.progressMinuteLimitLabel.Name = "progressMinuteLimitLabel"
        Me.progressMinuteLimitLabel.Size = New System.Drawing.Size(24, 20)
        Me.progressMinuteLimitLabel.TabIndex = 77
        Me.progressMinuteLimitLabel.Text = "00"
        Me.progressMinuteLimitLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'progressHourLimitLabel
        '
        Me.progressHourLimitLabel.BackColor = System.Drawing.Color.Black
        Me.progressHourLimitLabel.ForeColor = System.Drawing.Color.White
        Me.progressHourLimitLabel.Location = New System.Drawing.Point(331, 268)
        Me.progressHourLimitLabel.Name = "progressHourLimitLabel"
        Me.progressHourLimitLabel.Size = New System.Drawing.Size(24, 20)
        Me.progressHourLimitLabel.TabIndex = 76
        Me.progressHourLimitLabel.Text = "00"
        Me.progressHourLimitLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.Black
        Me.Label11.ForeColor = System.Drawing.Color.White
        Me.Label11.Location = New System.Drawing.Point(307, 268)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(8, 20)
        Me.Label11.TabIndex = 81
        Me.Label11.Text = "s"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'statusLabel
        '
        Me.statusLabel.BackColor = System.Drawing.Color.Black
        Me.statusLabel.ForeColor = System.Drawing.Color.White
        Me.statusLabel.Location = New System.Drawing.Point(10, 249)
        Me.statusLabel.Name = "statusLabel"
        Me.statusLabel.Size = New System.Drawing.Size(364, 20)
        Me.statusLabel.TabIndex = 68
        Me.statusLabel.Text = "  Status: Initialising"
        Me.statusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.Black
        Me.Label10.ForeColor = System.Drawing.Color.White
        Me.Label10.Location = New System.Drawing.Point(10, 268)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(120, 20)
        Me.Label10.TabIndex = 69
        Me.Label10.Text = "  Recording Progress:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'configStatusLabel
        '
        Me.configStatusLabel.BackColor = System.Drawing.Color.Black
        Me.configStatusLabel.ForeColor = System.Drawing.Color.White
        Me.configStatusLabel.Location = New System.Drawing.Point(19, 228)
        Me.configStatusLabel.Name = "configStatusLabel"
        Me.configStatusLabel.Size = New System.Drawing.Size(409, 16)
        Me.configStatusLabel.TabIndex = 83
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.Location = New System.Drawing.Point(10, 242)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(426, 48)
        Me.PictureBox1.TabIndex = 84
        Me.PictureBox1.TabStop = False
        '
        'topGroupBox
        '
        Me.topGroupBox.Controls.Add(Me.tunerInputComboBoxUC)
        Me.topGroupBox.Controls.Add(Me.sbeRenderRefreshButton)
        Me.topGroupBox.Controls.Add(Me.dvbtChannelScanButton)
        Me.topGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.topGroupBox.Location = New System.Drawing.Point(14, 3)
        Me.topGroupBox.Name = "topGroupBox"
        Me.topGroupBox.Size = New System.Drawing.Size(775, 57)
        Me.topGroupBox.TabIndex = 57
        Me.topGroupBox.TabStop = False
        Me.topGroupBox.Text = "Record a Channel"
        '
        'tunerInputComboBoxUC
        '
        Me.tunerInputComboBoxUC.AutoValidate = System.Windows.Forms.AutoValidate.Disable
        Me.tunerInputComboBoxUC.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.tunerInputComboBoxUC.BackgroundImage = CType(resources.GetObject("tunerInputComboBoxUC.BackgroundImage"), System.Drawing.Image)
        Me.tunerInputComboBoxUC.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.tunerInputComboBoxUC.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tunerInputComboBoxUC.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tunerInputComboBoxUC.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.tunerInputComboBoxUC.Location = New System.Drawing.Point(14, 21)
        Me.tunerInputComboBoxUC.Name = "tunerInputComboBoxUC"
        Me.tunerInputComboBoxUC.Size = New System.Drawing.Size(409, 24)
        Me.tunerInputComboBoxUC.TabIndex = 3
        Me.tunerInputComboBoxUC.TunerFriendlyID = CType(0, Byte)
        '
        'sbeRenderRefreshButton
        '
        Me.sbeRenderRefreshButton.BackgroundImage = My.Resources.Resources.button_136x24
        Me.sbeRenderRefreshButton.BackgroundImageDisabled = Nothing
        Me.sbeRenderRefreshButton.BackgroundImageEnabled = Nothing
        Me.sbeRenderRefreshButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.sbeRenderRefreshButton.FlatAppearance.BorderSize = 0
        Me.sbeRenderRefreshButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.sbeRenderRefreshButton.Location = New System.Drawing.Point(628, 20)
        Me.sbeRenderRefreshButton.Name = "sbeRenderRefreshButton"
        Me.sbeRenderRefreshButton.Size = New System.Drawing.Size(136, 24)
        Me.sbeRenderRefreshButton.TabIndex = 2
        Me.sbeRenderRefreshButton.Text = "Refresh"
        Me.sbeRenderRefreshButton.TextToDraw = ""
        Me.sbeRenderRefreshButton.UseVisualStyleBackColor = False
        '
        'dvbtChannelScanButton
        '
        Me.dvbtChannelScanButton.BackgroundImage = My.Resources.Resources.button_136x24
        Me.dvbtChannelScanButton.BackgroundImageDisabled = Nothing
        Me.dvbtChannelScanButton.BackgroundImageEnabled = Nothing
        Me.dvbtChannelScanButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.dvbtChannelScanButton.FlatAppearance.BorderSize = 0
        Me.dvbtChannelScanButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.dvbtChannelScanButton.Location = New System.Drawing.Point(460, 20)
        Me.dvbtChannelScanButton.Name = "dvbtChannelScanButton"
        Me.dvbtChannelScanButton.Size = New System.Drawing.Size(136, 24)
        Me.dvbtChannelScanButton.TabIndex = 1
        Me.dvbtChannelScanButton.Text = "Scan"
        Me.dvbtChannelScanButton.TextToDraw = ""
        Me.dvbtChannelScanButton.UseVisualStyleBackColor = False
        '
        'CDVRRecordControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.Controls.Add(Me.topGroupBox)
        Me.Controls.Add(Me.PreviewHost)
        Me.Controls.Add(Me.manualRecordingGroupBox)
        Me.Controls.Add(Me.scheduledRecordingGroupBox)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.Name = "CDVRRecordControl"
        Me.Size = New System.Drawing.Size(812, 381)
        Me.manualRecordingGroupBox.ResumeLayout(False)
        Me.scheduledRecordingGroupBox.ResumeLayout(False)
        Me.PreviewHost.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.topGroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
