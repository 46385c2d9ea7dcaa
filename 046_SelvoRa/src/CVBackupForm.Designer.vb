Partial Class CVBackupForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            StopBackupData()
            StopQueryBackupDetails()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Windows Form Designer generated code"
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtLocalCachDirPath As System.Windows.Forms.TextBox
    Friend WithEvents lblLocaCachePath As System.Windows.Forms.Label
    Private WithEvents lblLocalCacheTotalChapters As System.Windows.Forms.Label
    Private WithEvents lblLocalCacheBackupStatusSeparator2 As System.Windows.Forms.Label
    Private WithEvents lblLocalCacheTotalChaptersInProgress As System.Windows.Forms.Label
    Private WithEvents lblLocalCacheBackupStatusSeparator1 As System.Windows.Forms.Label
    Private WithEvents lblLocalCacheChapterInProgress As System.Windows.Forms.Label
    Private WithEvents lblLocalCacheBackupStatus As System.Windows.Forms.Label
    Private WithEvents beginBackupButton As System.Windows.Forms.Button
    Private WithEvents sourceDataGroupBox As System.Windows.Forms.GroupBox
    Private WithEvents targetDataGroupBox As System.Windows.Forms.GroupBox
    Private WithEvents DatabasePathLabel As System.Windows.Forms.Label
    Private WithEvents DataPathLabel As System.Windows.Forms.Label
    Private WithEvents selectTargetPathButton As System.Windows.Forms.Button
    Private WithEvents backupProgressGroupBox As System.Windows.Forms.GroupBox
    Private WithEvents txtBackupTargetPath As System.Windows.Forms.TextBox
    Private WithEvents lblBackupFileDirPath As System.Windows.Forms.Label
    Private WithEvents lblBackupResourceDirPath As System.Windows.Forms.Label
    Private WithEvents lblBackupCoverImageDirPath As System.Windows.Forms.Label
    Private WithEvents chapterProgressLabel As System.Windows.Forms.Label
    Private WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents Label8 As System.Windows.Forms.Label
    Private WithEvents Label9 As System.Windows.Forms.Label
    Private WithEvents chapterTotalLabel As System.Windows.Forms.Label
    Private WithEvents coverTotalLabel As System.Windows.Forms.Label
    Private WithEvents resourceTotalLabel As System.Windows.Forms.Label
    Private WithEvents coverProgressLabel As System.Windows.Forms.Label
    Private WithEvents resourceProgressLabel As System.Windows.Forms.Label
    Private WithEvents backupProgressBar As System.Windows.Forms.ProgressBar
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents totalChaptersLabel As System.Windows.Forms.Label
    Private WithEvents totalResourcesLabel As System.Windows.Forms.Label
    Private WithEvents totalCoversLabel As System.Windows.Forms.Label
    Private WithEvents stopBackupButton As System.Windows.Forms.Button
    Private WithEvents totalDiskSpaceRequiredLabel As System.Windows.Forms.Label
    Private WithEvents progressToolTip As System.Windows.Forms.ToolTip
    Private WithEvents progressLabel As System.Windows.Forms.Label
    Private WithEvents lblBackupFileDirPath2 As System.Windows.Forms.Label
    Private WithEvents lblBackupFileDirPath3 As System.Windows.Forms.Label
    Private WithEvents lblBackupFileDirPath6 As System.Windows.Forms.Label
    Private WithEvents lblBackupFileDirPath7 As System.Windows.Forms.Label
    Private WithEvents lblBackupResourceDirPath0 As System.Windows.Forms.Label
    Private WithEvents lblBackupResourceDirPath1 As System.Windows.Forms.Label
    Private WithEvents lblBackupResourceDirPath3 As System.Windows.Forms.Label
    Private WithEvents lblBackupResourceDirPath5 As System.Windows.Forms.Label
    Private WithEvents lblBackupResourceDirPath7 As System.Windows.Forms.Label
    Private WithEvents totalImageLabel As System.Windows.Forms.Label
    Private WithEvents totalAudioLabel As System.Windows.Forms.Label
    Private WithEvents imageTotalLabel As System.Windows.Forms.Label
    Private WithEvents audioTotalLabel As System.Windows.Forms.Label
    Private WithEvents imageProgressLabel As System.Windows.Forms.Label
    Private WithEvents audioProgressLabel As System.Windows.Forms.Label
    Private WithEvents totalLoLabel As System.Windows.Forms.Label
    Private WithEvents loTotalLabel As System.Windows.Forms.Label
    Private WithEvents loProgressLabel As System.Windows.Forms.Label
    Private WithEvents lblBackupFileDirPath0 As System.Windows.Forms.Label
    Private WithEvents lblBackupFileDirPath1 As System.Windows.Forms.Label
    Private WithEvents lblBackupFileDirPath4 As System.Windows.Forms.Label
    Private WithEvents lblBackupFileDirPath5 As System.Windows.Forms.Label
    Private WithEvents ScheduleDailyRadio As System.Windows.Forms.RadioButton
    Private WithEvents ScheduleWeeklyRadio As System.Windows.Forms.RadioButton
    Private WithEvents ScheduleMonthlyRadio As System.Windows.Forms.RadioButton
    Private WithEvents ScheduleApplyButton As System.Windows.Forms.Button
    Private WithEvents ScheduleTimeCombo As System.Windows.Forms.ComboBox
    Private WithEvents scheduleGroupBox As System.Windows.Forms.GroupBox
    Private WithEvents scheduleCheckBox As System.Windows.Forms.CheckBox
    Private WithEvents lblBackupFileDirPath9 As System.Windows.Forms.Label
    Private WithEvents lblBackupResourceDirPath4 As System.Windows.Forms.Label
    Private WithEvents lblBackupSubtitleDirPath As System.Windows.Forms.Label
    Private WithEvents subtitleTotalLabel As System.Windows.Forms.Label
    Private WithEvents subtitleProgressLabel As System.Windows.Forms.Label
    Private WithEvents totalSubtitlesLabel As System.Windows.Forms.Label
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents lblDbFilePath As System.Windows.Forms.TextBox
    Private WithEvents lblDataDirPath As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CVBackupForm))
        Me.backupProgressBar = New System.Windows.Forms.ProgressBar
        Me.beginBackupButton = New System.Windows.Forms.Button
        Me.sourceDataGroupBox = New System.Windows.Forms.GroupBox
        Me.txtLocalCachDirPath = New System.Windows.Forms.TextBox
        Me.lblLocaCachePath = New System.Windows.Forms.Label
        Me.DataPathLabel = New System.Windows.Forms.Label
        Me.DatabasePathLabel = New System.Windows.Forms.Label
        Me.lblDbFilePath = New System.Windows.Forms.TextBox
        Me.targetDataGroupBox = New System.Windows.Forms.GroupBox
        Me.selectTargetPathButton = New System.Windows.Forms.Button
        Me.txtBackupTargetPath = New System.Windows.Forms.TextBox
        Me.backupProgressGroupBox = New System.Windows.Forms.GroupBox
        Me.lblLocalCacheTotalChapters = New System.Windows.Forms.Label
        Me.lblLocalCacheBackupStatusSeparator2 = New System.Windows.Forms.Label
        Me.lblLocalCacheTotalChaptersInProgress = New System.Windows.Forms.Label
        Me.lblLocalCacheBackupStatusSeparator1 = New System.Windows.Forms.Label
        Me.lblLocalCacheChapterInProgress = New System.Windows.Forms.Label
        Me.lblLocalCacheBackupStatus = New System.Windows.Forms.Label
        Me.totalSubtitlesLabel = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath9 = New System.Windows.Forms.Label
        Me.subtitleTotalLabel = New System.Windows.Forms.Label
        Me.lblBackupResourceDirPath4 = New System.Windows.Forms.Label
        Me.subtitleProgressLabel = New System.Windows.Forms.Label
        Me.lblBackupSubtitleDirPath = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath1 = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath0 = New System.Windows.Forms.Label
        Me.loProgressLabel = New System.Windows.Forms.Label
        Me.totalLoLabel = New System.Windows.Forms.Label
        Me.lblBackupResourceDirPath3 = New System.Windows.Forms.Label
        Me.loTotalLabel = New System.Windows.Forms.Label
        Me.lblBackupResourceDirPath5 = New System.Windows.Forms.Label
        Me.lblBackupResourceDirPath7 = New System.Windows.Forms.Label
        Me.totalImageLabel = New System.Windows.Forms.Label
        Me.totalAudioLabel = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath2 = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath3 = New System.Windows.Forms.Label
        Me.imageTotalLabel = New System.Windows.Forms.Label
        Me.audioTotalLabel = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath6 = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath7 = New System.Windows.Forms.Label
        Me.imageProgressLabel = New System.Windows.Forms.Label
        Me.audioProgressLabel = New System.Windows.Forms.Label
        Me.lblBackupResourceDirPath0 = New System.Windows.Forms.Label
        Me.lblBackupResourceDirPath1 = New System.Windows.Forms.Label
        Me.progressLabel = New System.Windows.Forms.Label
        Me.totalDiskSpaceRequiredLabel = New System.Windows.Forms.Label
        Me.totalCoversLabel = New System.Windows.Forms.Label
        Me.totalResourcesLabel = New System.Windows.Forms.Label
        Me.totalChaptersLabel = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.coverTotalLabel = New System.Windows.Forms.Label
        Me.resourceTotalLabel = New System.Windows.Forms.Label
        Me.chapterTotalLabel = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.coverProgressLabel = New System.Windows.Forms.Label
        Me.resourceProgressLabel = New System.Windows.Forms.Label
        Me.chapterProgressLabel = New System.Windows.Forms.Label
        Me.lblBackupCoverImageDirPath = New System.Windows.Forms.Label
        Me.lblBackupResourceDirPath = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath = New System.Windows.Forms.Label
        Me.stopBackupButton = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.progressToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.scheduleGroupBox = New System.Windows.Forms.GroupBox
        Me.ScheduleTimeCombo = New System.Windows.Forms.ComboBox
        Me.lblBackupFileDirPath5 = New System.Windows.Forms.Label
        Me.lblBackupFileDirPath4 = New System.Windows.Forms.Label
        Me.ScheduleMonthlyRadio = New System.Windows.Forms.RadioButton
        Me.ScheduleWeeklyRadio = New System.Windows.Forms.RadioButton
        Me.ScheduleDailyRadio = New System.Windows.Forms.RadioButton
        Me.ScheduleApplyButton = New System.Windows.Forms.Button
        Me.scheduleCheckBox = New System.Windows.Forms.CheckBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblDataDirPath = New System.Windows.Forms.TextBox
        Me.sourceDataGroupBox.SuspendLayout()
        Me.targetDataGroupBox.SuspendLayout()
        Me.backupProgressGroupBox.SuspendLayout()
        Me.scheduleGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'backupProgressBar
        '
        Me.backupProgressBar.Location = New System.Drawing.Point(16, 288)
        Me.backupProgressBar.Name = "backupProgressBar"
        Me.backupProgressBar.Size = New System.Drawing.Size(392, 24)
        Me.backupProgressBar.TabIndex = 14
        '
        'beginBackupButton
        '
        Me.beginBackupButton.Enabled = False
        Me.beginBackupButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.beginBackupButton.Location = New System.Drawing.Point(298, 252)
        Me.beginBackupButton.Name = "beginBackupButton"
        Me.beginBackupButton.Size = New System.Drawing.Size(110, 24)
        Me.beginBackupButton.TabIndex = 13
        Me.beginBackupButton.Text = "Backup Now"
        '
        'sourceDataGroupBox
        '
        Me.sourceDataGroupBox.Controls.Add(Me.txtLocalCachDirPath)
        Me.sourceDataGroupBox.Controls.Add(Me.lblLocaCachePath)
        Me.sourceDataGroupBox.Controls.Add(Me.DataPathLabel)
        Me.sourceDataGroupBox.Controls.Add(Me.DatabasePathLabel)
        Me.sourceDataGroupBox.Controls.Add(Me.lblDbFilePath)
        Me.sourceDataGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.sourceDataGroupBox.Location = New System.Drawing.Point(8, 8)
        Me.sourceDataGroupBox.Name = "sourceDataGroupBox"
        Me.sourceDataGroupBox.Size = New System.Drawing.Size(424, 112)
        Me.sourceDataGroupBox.TabIndex = 1
        Me.sourceDataGroupBox.TabStop = False
        Me.sourceDataGroupBox.Text = "ElvaRia Data for Backup"
        '
        'txtLocalCachDirPath
        '
        Me.txtLocalCachDirPath.BackColor = System.Drawing.SystemColors.Control
        Me.txtLocalCachDirPath.Location = New System.Drawing.Point(112, 76)
        Me.txtLocalCachDirPath.Name = "txtLocalCachDirPath"
        Me.txtLocalCachDirPath.ReadOnly = True
        Me.txtLocalCachDirPath.Size = New System.Drawing.Size(304, 20)
        Me.txtLocalCachDirPath.TabIndex = 20
        '
        'lblLocaCachePath
        '
        Me.lblLocaCachePath.Location = New System.Drawing.Point(16, 76)
        Me.lblLocaCachePath.Name = "lblLocaCachePath"
        Me.lblLocaCachePath.Size = New System.Drawing.Size(98, 16)
        Me.lblLocaCachePath.TabIndex = 19
        Me.lblLocaCachePath.Text = "Local Cache Path:"
        Me.lblLocaCachePath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DataPathLabel
        '
        Me.DataPathLabel.Location = New System.Drawing.Point(16, 50)
        Me.DataPathLabel.Name = "DataPathLabel"
        Me.DataPathLabel.Size = New System.Drawing.Size(96, 16)
        Me.DataPathLabel.TabIndex = 1
        Me.DataPathLabel.Text = "Binary Data Path:"
        Me.DataPathLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DatabasePathLabel
        '
        Me.DatabasePathLabel.Location = New System.Drawing.Point(16, 24)
        Me.DatabasePathLabel.Name = "DatabasePathLabel"
        Me.DatabasePathLabel.Size = New System.Drawing.Size(96, 16)
        Me.DatabasePathLabel.TabIndex = 0
        Me.DatabasePathLabel.Text = "Database Path:"
        Me.DatabasePathLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDbFilePath
        '
        Me.lblDbFilePath.Location = New System.Drawing.Point(112, 22)
        Me.lblDbFilePath.Name = "lblDbFilePath"
        Me.lblDbFilePath.ReadOnly = True
        Me.lblDbFilePath.Size = New System.Drawing.Size(304, 20)
        Me.lblDbFilePath.TabIndex = 18
        '
        'targetDataGroupBox
        '
        Me.targetDataGroupBox.Controls.Add(Me.selectTargetPathButton)
        Me.targetDataGroupBox.Controls.Add(Me.txtBackupTargetPath)
        Me.targetDataGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.targetDataGroupBox.Location = New System.Drawing.Point(8, 136)
        Me.targetDataGroupBox.Name = "targetDataGroupBox"
        Me.targetDataGroupBox.Size = New System.Drawing.Size(424, 64)
        Me.targetDataGroupBox.TabIndex = 4
        Me.targetDataGroupBox.TabStop = False
        Me.targetDataGroupBox.Text = "Backup Target Path for ElvaRia Data"
        '
        'selectTargetPathButton
        '
        Me.selectTargetPathButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.selectTargetPathButton.Location = New System.Drawing.Point(388, 24)
        Me.selectTargetPathButton.Name = "selectTargetPathButton"
        Me.selectTargetPathButton.Size = New System.Drawing.Size(20, 20)
        Me.selectTargetPathButton.TabIndex = 6
        Me.selectTargetPathButton.Text = ".."
        '
        'txtBackupTargetPath
        '
        Me.txtBackupTargetPath.Location = New System.Drawing.Point(15, 24)
        Me.txtBackupTargetPath.Name = "txtBackupTargetPath"
        Me.txtBackupTargetPath.Size = New System.Drawing.Size(368, 20)
        Me.txtBackupTargetPath.TabIndex = 5
        '
        'backupProgressGroupBox
        '
        Me.backupProgressGroupBox.Controls.Add(Me.lblLocalCacheTotalChapters)
        Me.backupProgressGroupBox.Controls.Add(Me.lblLocalCacheBackupStatusSeparator2)
        Me.backupProgressGroupBox.Controls.Add(Me.lblLocalCacheTotalChaptersInProgress)
        Me.backupProgressGroupBox.Controls.Add(Me.lblLocalCacheBackupStatusSeparator1)
        Me.backupProgressGroupBox.Controls.Add(Me.lblLocalCacheChapterInProgress)
        Me.backupProgressGroupBox.Controls.Add(Me.lblLocalCacheBackupStatus)
        Me.backupProgressGroupBox.Controls.Add(Me.totalSubtitlesLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupFileDirPath9)
        Me.backupProgressGroupBox.Controls.Add(Me.subtitleTotalLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupResourceDirPath4)
        Me.backupProgressGroupBox.Controls.Add(Me.subtitleProgressLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupSubtitleDirPath)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupFileDirPath1)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupFileDirPath0)
        Me.backupProgressGroupBox.Controls.Add(Me.loProgressLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.totalLoLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupResourceDirPath3)
        Me.backupProgressGroupBox.Controls.Add(Me.loTotalLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupResourceDirPath5)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupResourceDirPath7)
        Me.backupProgressGroupBox.Controls.Add(Me.totalImageLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.totalAudioLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupFileDirPath2)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupFileDirPath3)
        Me.backupProgressGroupBox.Controls.Add(Me.imageTotalLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.audioTotalLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupFileDirPath6)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupFileDirPath7)
        Me.backupProgressGroupBox.Controls.Add(Me.imageProgressLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.audioProgressLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupResourceDirPath0)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupResourceDirPath1)
        Me.backupProgressGroupBox.Controls.Add(Me.progressLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.totalDiskSpaceRequiredLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.totalCoversLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.totalResourcesLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.totalChaptersLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.Label6)
        Me.backupProgressGroupBox.Controls.Add(Me.Label5)
        Me.backupProgressGroupBox.Controls.Add(Me.Label4)
        Me.backupProgressGroupBox.Controls.Add(Me.coverTotalLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.resourceTotalLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.chapterTotalLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.Label9)
        Me.backupProgressGroupBox.Controls.Add(Me.Label8)
        Me.backupProgressGroupBox.Controls.Add(Me.Label7)
        Me.backupProgressGroupBox.Controls.Add(Me.coverProgressLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.resourceProgressLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.chapterProgressLabel)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupCoverImageDirPath)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupResourceDirPath)
        Me.backupProgressGroupBox.Controls.Add(Me.lblBackupFileDirPath)
        Me.backupProgressGroupBox.Controls.Add(Me.backupProgressBar)
        Me.backupProgressGroupBox.Controls.Add(Me.beginBackupButton)
        Me.backupProgressGroupBox.Controls.Add(Me.stopBackupButton)
        Me.backupProgressGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.backupProgressGroupBox.Location = New System.Drawing.Point(8, 296)
        Me.backupProgressGroupBox.Name = "backupProgressGroupBox"
        Me.backupProgressGroupBox.Size = New System.Drawing.Size(424, 348)
        Me.backupProgressGroupBox.TabIndex = 12
        Me.backupProgressGroupBox.TabStop = False
        Me.backupProgressGroupBox.Text = "Backup Progress"
        '
        'lblLocalCacheTotalChapters
        '
        Me.lblLocalCacheTotalChapters.Location = New System.Drawing.Point(360, 216)
        Me.lblLocalCacheTotalChapters.Name = "lblLocalCacheTotalChapters"
        Me.lblLocalCacheTotalChapters.Size = New System.Drawing.Size(56, 16)
        Me.lblLocalCacheTotalChapters.TabIndex = 53
        Me.lblLocalCacheTotalChapters.Text = "0"
        Me.lblLocalCacheTotalChapters.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLocalCacheBackupStatusSeparator2
        '
        Me.lblLocalCacheBackupStatusSeparator2.Location = New System.Drawing.Point(344, 216)
        Me.lblLocalCacheBackupStatusSeparator2.Name = "lblLocalCacheBackupStatusSeparator2"
        Me.lblLocalCacheBackupStatusSeparator2.Size = New System.Drawing.Size(16, 16)
        Me.lblLocalCacheBackupStatusSeparator2.TabIndex = 52
        Me.lblLocalCacheBackupStatusSeparator2.Text = "/"
        Me.lblLocalCacheBackupStatusSeparator2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLocalCacheTotalChaptersInProgress
        '
        Me.lblLocalCacheTotalChaptersInProgress.Location = New System.Drawing.Point(300, 216)
        Me.lblLocalCacheTotalChaptersInProgress.Name = "lblLocalCacheTotalChaptersInProgress"
        Me.lblLocalCacheTotalChaptersInProgress.Size = New System.Drawing.Size(48, 16)
        Me.lblLocalCacheTotalChaptersInProgress.TabIndex = 51
        Me.lblLocalCacheTotalChaptersInProgress.Text = "0"
        Me.lblLocalCacheTotalChaptersInProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLocalCacheBackupStatusSeparator1
        '
        Me.lblLocalCacheBackupStatusSeparator1.Location = New System.Drawing.Point(280, 216)
        Me.lblLocalCacheBackupStatusSeparator1.Name = "lblLocalCacheBackupStatusSeparator1"
        Me.lblLocalCacheBackupStatusSeparator1.Size = New System.Drawing.Size(16, 16)
        Me.lblLocalCacheBackupStatusSeparator1.TabIndex = 50
        Me.lblLocalCacheBackupStatusSeparator1.Text = "/"
        Me.lblLocalCacheBackupStatusSeparator1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLocalCacheChapterInProgress
        '
        Me.lblLocalCacheChapterInProgress.Location = New System.Drawing.Point(236, 216)
        Me.lblLocalCacheChapterInProgress.Name = "lblLocalCacheChapterInProgress"
        Me.lblLocalCacheChapterInProgress.Size = New System.Drawing.Size(48, 16)
        Me.lblLocalCacheChapterInProgress.TabIndex = 49
        Me.lblLocalCacheChapterInProgress.Text = "0"
        Me.lblLocalCacheChapterInProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLocalCacheBackupStatus
        '
        Me.lblLocalCacheBackupStatus.Location = New System.Drawing.Point(16, 216)
        Me.lblLocalCacheBackupStatus.Name = "lblLocalCacheBackupStatus"
        Me.lblLocalCacheBackupStatus.Size = New System.Drawing.Size(218, 16)
        Me.lblLocalCacheBackupStatus.TabIndex = 48
        Me.lblLocalCacheBackupStatus.Text = "Local cache files altered since last backup:"
        Me.lblLocalCacheBackupStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'totalSubtitlesLabel
        '
        Me.totalSubtitlesLabel.Location = New System.Drawing.Point(360, 192)
        Me.totalSubtitlesLabel.Name = "totalSubtitlesLabel"
        Me.totalSubtitlesLabel.Size = New System.Drawing.Size(56, 16)
        Me.totalSubtitlesLabel.TabIndex = 47
        Me.totalSubtitlesLabel.Text = "0"
        Me.totalSubtitlesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupFileDirPath9
        '
        Me.lblBackupFileDirPath9.Location = New System.Drawing.Point(344, 192)
        Me.lblBackupFileDirPath9.Name = "lblBackupFileDirPath9"
        Me.lblBackupFileDirPath9.Size = New System.Drawing.Size(16, 16)
        Me.lblBackupFileDirPath9.TabIndex = 46
        Me.lblBackupFileDirPath9.Text = "/"
        Me.lblBackupFileDirPath9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'subtitleTotalLabel
        '
        Me.subtitleTotalLabel.Location = New System.Drawing.Point(300, 192)
        Me.subtitleTotalLabel.Name = "subtitleTotalLabel"
        Me.subtitleTotalLabel.Size = New System.Drawing.Size(48, 16)
        Me.subtitleTotalLabel.TabIndex = 45
        Me.subtitleTotalLabel.Text = "0"
        Me.subtitleTotalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupResourceDirPath4
        '
        Me.lblBackupResourceDirPath4.Location = New System.Drawing.Point(280, 192)
        Me.lblBackupResourceDirPath4.Name = "lblBackupResourceDirPath4"
        Me.lblBackupResourceDirPath4.Size = New System.Drawing.Size(16, 16)
        Me.lblBackupResourceDirPath4.TabIndex = 44
        Me.lblBackupResourceDirPath4.Text = "/"
        Me.lblBackupResourceDirPath4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'subtitleProgressLabel
        '
        Me.subtitleProgressLabel.Location = New System.Drawing.Point(237, 192)
        Me.subtitleProgressLabel.Name = "subtitleProgressLabel"
        Me.subtitleProgressLabel.Size = New System.Drawing.Size(48, 16)
        Me.subtitleProgressLabel.TabIndex = 43
        Me.subtitleProgressLabel.Text = "0"
        Me.subtitleProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupSubtitleDirPath
        '
        Me.lblBackupSubtitleDirPath.Location = New System.Drawing.Point(16, 192)
        Me.lblBackupSubtitleDirPath.Name = "lblBackupSubtitleDirPath"
        Me.lblBackupSubtitleDirPath.Size = New System.Drawing.Size(208, 16)
        Me.lblBackupSubtitleDirPath.TabIndex = 42
        Me.lblBackupSubtitleDirPath.Text = "Subtitle files altered since last backup:"
        Me.lblBackupSubtitleDirPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBackupFileDirPath1
        '
        Me.lblBackupFileDirPath1.Location = New System.Drawing.Point(252, 14)
        Me.lblBackupFileDirPath1.Name = "lblBackupFileDirPath1"
        Me.lblBackupFileDirPath1.Size = New System.Drawing.Size(96, 32)
        Me.lblBackupFileDirPath1.TabIndex = 41
        Me.lblBackupFileDirPath1.Text = "Backup Progress"
        Me.lblBackupFileDirPath1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupFileDirPath0
        '
        Me.lblBackupFileDirPath0.Location = New System.Drawing.Point(358, 10)
        Me.lblBackupFileDirPath0.Name = "lblBackupFileDirPath0"
        Me.lblBackupFileDirPath0.Size = New System.Drawing.Size(56, 32)
        Me.lblBackupFileDirPath0.TabIndex = 40
        Me.lblBackupFileDirPath0.Text = "Total files in Library"
        Me.lblBackupFileDirPath0.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'loProgressLabel
        '
        Me.loProgressLabel.Location = New System.Drawing.Point(236, 120)
        Me.loProgressLabel.Name = "loProgressLabel"
        Me.loProgressLabel.Size = New System.Drawing.Size(48, 16)
        Me.loProgressLabel.TabIndex = 35
        Me.loProgressLabel.Text = "0"
        Me.loProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'totalLoLabel
        '
        Me.totalLoLabel.Location = New System.Drawing.Point(360, 120)
        Me.totalLoLabel.Name = "totalLoLabel"
        Me.totalLoLabel.Size = New System.Drawing.Size(56, 16)
        Me.totalLoLabel.TabIndex = 39
        Me.totalLoLabel.Text = "0"
        Me.totalLoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupResourceDirPath3
        '
        Me.lblBackupResourceDirPath3.Location = New System.Drawing.Point(344, 120)
        Me.lblBackupResourceDirPath3.Name = "lblBackupResourceDirPath3"
        Me.lblBackupResourceDirPath3.Size = New System.Drawing.Size(16, 16)
        Me.lblBackupResourceDirPath3.TabIndex = 38
        Me.lblBackupResourceDirPath3.Text = "/"
        Me.lblBackupResourceDirPath3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'loTotalLabel
        '
        Me.loTotalLabel.Location = New System.Drawing.Point(300, 120)
        Me.loTotalLabel.Name = "loTotalLabel"
        Me.loTotalLabel.Size = New System.Drawing.Size(48, 16)
        Me.loTotalLabel.TabIndex = 37
        Me.loTotalLabel.Text = "0"
        Me.loTotalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupResourceDirPath5
        '
        Me.lblBackupResourceDirPath5.Location = New System.Drawing.Point(280, 120)
        Me.lblBackupResourceDirPath5.Name = "lblBackupResourceDirPath5"
        Me.lblBackupResourceDirPath5.Size = New System.Drawing.Size(16, 16)
        Me.lblBackupResourceDirPath5.TabIndex = 36
        Me.lblBackupResourceDirPath5.Text = "/"
        Me.lblBackupResourceDirPath5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupResourceDirPath7
        '
        Me.lblBackupResourceDirPath7.Location = New System.Drawing.Point(16, 120)
        Me.lblBackupResourceDirPath7.Name = "lblBackupResourceDirPath7"
        Me.lblBackupResourceDirPath7.Size = New System.Drawing.Size(224, 16)
        Me.lblBackupResourceDirPath7.TabIndex = 34
        Me.lblBackupResourceDirPath7.Text = "Learning objects altered since last backup:"
        Me.lblBackupResourceDirPath7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'totalImageLabel
        '
        Me.totalImageLabel.Location = New System.Drawing.Point(360, 96)
        Me.totalImageLabel.Name = "totalImageLabel"
        Me.totalImageLabel.Size = New System.Drawing.Size(56, 16)
        Me.totalImageLabel.TabIndex = 33
        Me.totalImageLabel.Text = "0"
        Me.totalImageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'totalAudioLabel
        '
        Me.totalAudioLabel.Location = New System.Drawing.Point(360, 72)
        Me.totalAudioLabel.Name = "totalAudioLabel"
        Me.totalAudioLabel.Size = New System.Drawing.Size(56, 16)
        Me.totalAudioLabel.TabIndex = 32
        Me.totalAudioLabel.Text = "0"
        Me.totalAudioLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupFileDirPath2
        '
        Me.lblBackupFileDirPath2.Location = New System.Drawing.Point(344, 96)
        Me.lblBackupFileDirPath2.Name = "lblBackupFileDirPath2"
        Me.lblBackupFileDirPath2.Size = New System.Drawing.Size(16, 16)
        Me.lblBackupFileDirPath2.TabIndex = 31
        Me.lblBackupFileDirPath2.Text = "/"
        Me.lblBackupFileDirPath2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupFileDirPath3
        '
        Me.lblBackupFileDirPath3.Location = New System.Drawing.Point(344, 72)
        Me.lblBackupFileDirPath3.Name = "lblBackupFileDirPath3"
        Me.lblBackupFileDirPath3.Size = New System.Drawing.Size(16, 16)
        Me.lblBackupFileDirPath3.TabIndex = 30
        Me.lblBackupFileDirPath3.Text = "/"
        Me.lblBackupFileDirPath3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'imageTotalLabel
        '
        Me.imageTotalLabel.Location = New System.Drawing.Point(300, 96)
        Me.imageTotalLabel.Name = "imageTotalLabel"
        Me.imageTotalLabel.Size = New System.Drawing.Size(48, 16)
        Me.imageTotalLabel.TabIndex = 29
        Me.imageTotalLabel.Text = "0"
        Me.imageTotalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'audioTotalLabel
        '
        Me.audioTotalLabel.Location = New System.Drawing.Point(300, 72)
        Me.audioTotalLabel.Name = "audioTotalLabel"
        Me.audioTotalLabel.Size = New System.Drawing.Size(48, 16)
        Me.audioTotalLabel.TabIndex = 28
        Me.audioTotalLabel.Text = "0"
        Me.audioTotalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupFileDirPath6
        '
        Me.lblBackupFileDirPath6.Location = New System.Drawing.Point(280, 96)
        Me.lblBackupFileDirPath6.Name = "lblBackupFileDirPath6"
        Me.lblBackupFileDirPath6.Size = New System.Drawing.Size(16, 16)
        Me.lblBackupFileDirPath6.TabIndex = 27
        Me.lblBackupFileDirPath6.Text = "/"
        Me.lblBackupFileDirPath6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupFileDirPath7
        '
        Me.lblBackupFileDirPath7.Location = New System.Drawing.Point(280, 72)
        Me.lblBackupFileDirPath7.Name = "lblBackupFileDirPath7"
        Me.lblBackupFileDirPath7.Size = New System.Drawing.Size(16, 16)
        Me.lblBackupFileDirPath7.TabIndex = 26
        Me.lblBackupFileDirPath7.Text = "/"
        Me.lblBackupFileDirPath7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'imageProgressLabel
        '
        Me.imageProgressLabel.Location = New System.Drawing.Point(236, 96)
        Me.imageProgressLabel.Name = "imageProgressLabel"
        Me.imageProgressLabel.Size = New System.Drawing.Size(48, 16)
        Me.imageProgressLabel.TabIndex = 25
        Me.imageProgressLabel.Text = "0"
        Me.imageProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'audioProgressLabel
        '
        Me.audioProgressLabel.Location = New System.Drawing.Point(236, 72)
        Me.audioProgressLabel.Name = "audioProgressLabel"
        Me.audioProgressLabel.Size = New System.Drawing.Size(48, 16)
        Me.audioProgressLabel.TabIndex = 24
        Me.audioProgressLabel.Text = "0"
        Me.audioProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupResourceDirPath0
        '
        Me.lblBackupResourceDirPath0.Location = New System.Drawing.Point(16, 96)
        Me.lblBackupResourceDirPath0.Name = "lblBackupResourceDirPath0"
        Me.lblBackupResourceDirPath0.Size = New System.Drawing.Size(208, 16)
        Me.lblBackupResourceDirPath0.TabIndex = 23
        Me.lblBackupResourceDirPath0.Text = "Image files altered since last backup:"
        Me.lblBackupResourceDirPath0.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBackupResourceDirPath1
        '
        Me.lblBackupResourceDirPath1.Location = New System.Drawing.Point(16, 72)
        Me.lblBackupResourceDirPath1.Name = "lblBackupResourceDirPath1"
        Me.lblBackupResourceDirPath1.Size = New System.Drawing.Size(208, 16)
        Me.lblBackupResourceDirPath1.TabIndex = 22
        Me.lblBackupResourceDirPath1.Text = "Audio files altered since last backup:"
        Me.lblBackupResourceDirPath1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'progressLabel
        '
        Me.progressLabel.Location = New System.Drawing.Point(15, 315)
        Me.progressLabel.Name = "progressLabel"
        Me.progressLabel.Size = New System.Drawing.Size(393, 16)
        Me.progressLabel.TabIndex = 21
        Me.progressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'totalDiskSpaceRequiredLabel
        '
        Me.totalDiskSpaceRequiredLabel.Location = New System.Drawing.Point(16, 252)
        Me.totalDiskSpaceRequiredLabel.Name = "totalDiskSpaceRequiredLabel"
        Me.totalDiskSpaceRequiredLabel.Size = New System.Drawing.Size(262, 16)
        Me.totalDiskSpaceRequiredLabel.TabIndex = 20
        Me.totalDiskSpaceRequiredLabel.Text = "Total disk space required for backup:"
        '
        'totalCoversLabel
        '
        Me.totalCoversLabel.Location = New System.Drawing.Point(360, 168)
        Me.totalCoversLabel.Name = "totalCoversLabel"
        Me.totalCoversLabel.Size = New System.Drawing.Size(56, 16)
        Me.totalCoversLabel.TabIndex = 18
        Me.totalCoversLabel.Text = "0"
        Me.totalCoversLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'totalResourcesLabel
        '
        Me.totalResourcesLabel.Location = New System.Drawing.Point(360, 144)
        Me.totalResourcesLabel.Name = "totalResourcesLabel"
        Me.totalResourcesLabel.Size = New System.Drawing.Size(56, 16)
        Me.totalResourcesLabel.TabIndex = 17
        Me.totalResourcesLabel.Text = "0"
        Me.totalResourcesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'totalChaptersLabel
        '
        Me.totalChaptersLabel.Location = New System.Drawing.Point(360, 48)
        Me.totalChaptersLabel.Name = "totalChaptersLabel"
        Me.totalChaptersLabel.Size = New System.Drawing.Size(56, 16)
        Me.totalChaptersLabel.TabIndex = 16
        Me.totalChaptersLabel.Text = "0"
        Me.totalChaptersLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(344, 168)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(16, 16)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = "/"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(344, 144)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(16, 16)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "/"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(344, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(16, 16)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "/"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'coverTotalLabel
        '
        Me.coverTotalLabel.Location = New System.Drawing.Point(300, 168)
        Me.coverTotalLabel.Name = "coverTotalLabel"
        Me.coverTotalLabel.Size = New System.Drawing.Size(48, 16)
        Me.coverTotalLabel.TabIndex = 12
        Me.coverTotalLabel.Text = "0"
        Me.coverTotalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'resourceTotalLabel
        '
        Me.resourceTotalLabel.Location = New System.Drawing.Point(300, 144)
        Me.resourceTotalLabel.Name = "resourceTotalLabel"
        Me.resourceTotalLabel.Size = New System.Drawing.Size(48, 16)
        Me.resourceTotalLabel.TabIndex = 11
        Me.resourceTotalLabel.Text = "0"
        Me.resourceTotalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chapterTotalLabel
        '
        Me.chapterTotalLabel.Location = New System.Drawing.Point(300, 48)
        Me.chapterTotalLabel.Name = "chapterTotalLabel"
        Me.chapterTotalLabel.Size = New System.Drawing.Size(48, 16)
        Me.chapterTotalLabel.TabIndex = 10
        Me.chapterTotalLabel.Text = "0"
        Me.chapterTotalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(280, 168)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(16, 16)
        Me.Label9.TabIndex = 9
        Me.Label9.Text = "/"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(280, 144)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(16, 16)
        Me.Label8.TabIndex = 8
        Me.Label8.Text = "/"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(280, 48)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(16, 16)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "/"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'coverProgressLabel
        '
        Me.coverProgressLabel.Location = New System.Drawing.Point(236, 168)
        Me.coverProgressLabel.Name = "coverProgressLabel"
        Me.coverProgressLabel.Size = New System.Drawing.Size(48, 16)
        Me.coverProgressLabel.TabIndex = 6
        Me.coverProgressLabel.Text = "0"
        Me.coverProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'resourceProgressLabel
        '
        Me.resourceProgressLabel.Location = New System.Drawing.Point(236, 144)
        Me.resourceProgressLabel.Name = "resourceProgressLabel"
        Me.resourceProgressLabel.Size = New System.Drawing.Size(48, 16)
        Me.resourceProgressLabel.TabIndex = 5
        Me.resourceProgressLabel.Text = "0"
        Me.resourceProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chapterProgressLabel
        '
        Me.chapterProgressLabel.Location = New System.Drawing.Point(236, 48)
        Me.chapterProgressLabel.Name = "chapterProgressLabel"
        Me.chapterProgressLabel.Size = New System.Drawing.Size(48, 16)
        Me.chapterProgressLabel.TabIndex = 4
        Me.chapterProgressLabel.Text = "0"
        Me.chapterProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupCoverImageDirPath
        '
        Me.lblBackupCoverImageDirPath.Location = New System.Drawing.Point(16, 168)
        Me.lblBackupCoverImageDirPath.Name = "lblBackupCoverImageDirPath"
        Me.lblBackupCoverImageDirPath.Size = New System.Drawing.Size(208, 16)
        Me.lblBackupCoverImageDirPath.TabIndex = 3
        Me.lblBackupCoverImageDirPath.Text = "Cover images altered since last backup:"
        Me.lblBackupCoverImageDirPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBackupResourceDirPath
        '
        Me.lblBackupResourceDirPath.Location = New System.Drawing.Point(16, 144)
        Me.lblBackupResourceDirPath.Name = "lblBackupResourceDirPath"
        Me.lblBackupResourceDirPath.Size = New System.Drawing.Size(208, 16)
        Me.lblBackupResourceDirPath.TabIndex = 2
        Me.lblBackupResourceDirPath.Text = "Resource files altered since last backup:"
        Me.lblBackupResourceDirPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBackupFileDirPath
        '
        Me.lblBackupFileDirPath.Location = New System.Drawing.Point(16, 48)
        Me.lblBackupFileDirPath.Name = "lblBackupFileDirPath"
        Me.lblBackupFileDirPath.Size = New System.Drawing.Size(208, 16)
        Me.lblBackupFileDirPath.TabIndex = 1
        Me.lblBackupFileDirPath.Text = "Video files altered since last backup:"
        Me.lblBackupFileDirPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stopBackupButton
        '
        Me.stopBackupButton.Enabled = False
        Me.stopBackupButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.stopBackupButton.Location = New System.Drawing.Point(298, 252)
        Me.stopBackupButton.Name = "stopBackupButton"
        Me.stopBackupButton.Size = New System.Drawing.Size(110, 24)
        Me.stopBackupButton.TabIndex = 9
        Me.stopBackupButton.Text = "Cancel Backup"
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(176, 654)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.TabIndex = 15
        Me.btnOK.Text = "OK"
        '
        'progressToolTip
        '
        Me.progressToolTip.AutomaticDelay = 0
        '
        'scheduleGroupBox
        '
        Me.scheduleGroupBox.Controls.Add(Me.ScheduleTimeCombo)
        Me.scheduleGroupBox.Controls.Add(Me.lblBackupFileDirPath5)
        Me.scheduleGroupBox.Controls.Add(Me.lblBackupFileDirPath4)
        Me.scheduleGroupBox.Controls.Add(Me.ScheduleMonthlyRadio)
        Me.scheduleGroupBox.Controls.Add(Me.ScheduleWeeklyRadio)
        Me.scheduleGroupBox.Controls.Add(Me.ScheduleDailyRadio)
        Me.scheduleGroupBox.Enabled = False
        Me.scheduleGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.scheduleGroupBox.Location = New System.Drawing.Point(8, 208)
        Me.scheduleGroupBox.Name = "scheduleGroupBox"
        Me.scheduleGroupBox.Size = New System.Drawing.Size(424, 80)
        Me.scheduleGroupBox.TabIndex = 7
        Me.scheduleGroupBox.TabStop = False
        Me.scheduleGroupBox.Text = "Schedule"
        '
        'ScheduleTimeCombo
        '
        Me.ScheduleTimeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ScheduleTimeCombo.Items.AddRange(New Object() {"12 AM", "1 AM", "2 AM", "3 AM", "4 AM", "5 AM", "6 AM", "7 AM", "8 AM", "9 AM", "10 AM", "11 AM", "-----", "12 PM", "1 PM", "2 PM", "3 PM", "4 PM", "5 PM", "6 PM", "7 PM", "8 PM", "9 PM", "10 PM", "11 PM"})
        Me.ScheduleTimeCombo.Location = New System.Drawing.Point(104, 46)
        Me.ScheduleTimeCombo.Name = "ScheduleTimeCombo"
        Me.ScheduleTimeCombo.Size = New System.Drawing.Size(70, 21)
        Me.ScheduleTimeCombo.TabIndex = 11
        '
        'lblBackupFileDirPath5
        '
        Me.lblBackupFileDirPath5.Location = New System.Drawing.Point(16, 22)
        Me.lblBackupFileDirPath5.Name = "lblBackupFileDirPath5"
        Me.lblBackupFileDirPath5.Size = New System.Drawing.Size(62, 16)
        Me.lblBackupFileDirPath5.TabIndex = 5
        Me.lblBackupFileDirPath5.Text = "Frequency:"
        Me.lblBackupFileDirPath5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblBackupFileDirPath4
        '
        Me.lblBackupFileDirPath4.Location = New System.Drawing.Point(16, 50)
        Me.lblBackupFileDirPath4.Name = "lblBackupFileDirPath4"
        Me.lblBackupFileDirPath4.Size = New System.Drawing.Size(80, 16)
        Me.lblBackupFileDirPath4.TabIndex = 4
        Me.lblBackupFileDirPath4.Text = "Run backup at:"
        Me.lblBackupFileDirPath4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'ScheduleMonthlyRadio
        '
        Me.ScheduleMonthlyRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ScheduleMonthlyRadio.Location = New System.Drawing.Point(244, 18)
        Me.ScheduleMonthlyRadio.Name = "ScheduleMonthlyRadio"
        Me.ScheduleMonthlyRadio.Size = New System.Drawing.Size(104, 24)
        Me.ScheduleMonthlyRadio.TabIndex = 10
        Me.ScheduleMonthlyRadio.Text = "Monthly"
        '
        'ScheduleWeeklyRadio
        '
        Me.ScheduleWeeklyRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ScheduleWeeklyRadio.Location = New System.Drawing.Point(168, 18)
        Me.ScheduleWeeklyRadio.Name = "ScheduleWeeklyRadio"
        Me.ScheduleWeeklyRadio.Size = New System.Drawing.Size(104, 24)
        Me.ScheduleWeeklyRadio.TabIndex = 9
        Me.ScheduleWeeklyRadio.Text = "Weekly"
        '
        'ScheduleDailyRadio
        '
        Me.ScheduleDailyRadio.Checked = True
        Me.ScheduleDailyRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ScheduleDailyRadio.Location = New System.Drawing.Point(104, 18)
        Me.ScheduleDailyRadio.Name = "ScheduleDailyRadio"
        Me.ScheduleDailyRadio.Size = New System.Drawing.Size(104, 24)
        Me.ScheduleDailyRadio.TabIndex = 8
        Me.ScheduleDailyRadio.TabStop = True
        Me.ScheduleDailyRadio.Text = "Daily"
        '
        'ScheduleApplyButton
        '
        Me.ScheduleApplyButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ScheduleApplyButton.Enabled = False
        Me.ScheduleApplyButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ScheduleApplyButton.Location = New System.Drawing.Point(354, 654)
        Me.ScheduleApplyButton.Name = "ScheduleApplyButton"
        Me.ScheduleApplyButton.Size = New System.Drawing.Size(80, 24)
        Me.ScheduleApplyButton.TabIndex = 17
        Me.ScheduleApplyButton.Text = "Apply"
        '
        'scheduleCheckBox
        '
        Me.scheduleCheckBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.scheduleCheckBox.Location = New System.Drawing.Point(16, 202)
        Me.scheduleCheckBox.Name = "scheduleCheckBox"
        Me.scheduleCheckBox.Size = New System.Drawing.Size(111, 24)
        Me.scheduleCheckBox.TabIndex = 7
        Me.scheduleCheckBox.Text = "Schedule Backup"
        Me.scheduleCheckBox.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(264, 654)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 16
        Me.btnCancel.Text = "Cancel"
        '
        'lblDataDirPath
        '
        Me.lblDataDirPath.Location = New System.Drawing.Point(120, 56)
        Me.lblDataDirPath.Name = "lblDataDirPath"
        Me.lblDataDirPath.ReadOnly = True
        Me.lblDataDirPath.Size = New System.Drawing.Size(304, 20)
        Me.lblDataDirPath.TabIndex = 18
        '
        'CVBackupForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(440, 684)
        Me.Controls.Add(Me.targetDataGroupBox)
        Me.Controls.Add(Me.lblDataDirPath)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.scheduleCheckBox)
        Me.Controls.Add(Me.scheduleGroupBox)
        Me.Controls.Add(Me.backupProgressGroupBox)
        Me.Controls.Add(Me.sourceDataGroupBox)
        Me.Controls.Add(Me.ScheduleApplyButton)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "CVBackupForm"
        Me.Text = "ElvaRia Backup Utility"
        Me.sourceDataGroupBox.ResumeLayout(False)
        Me.sourceDataGroupBox.PerformLayout()
        Me.targetDataGroupBox.ResumeLayout(False)
        Me.targetDataGroupBox.PerformLayout()
        Me.backupProgressGroupBox.ResumeLayout(False)
        Me.scheduleGroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region

End Class
