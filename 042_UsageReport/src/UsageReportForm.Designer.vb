Imports ElvaRia.CvControls

Partial Class UsageReportForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Private components As System.ComponentModel.IContainer
    Private WithEvents titleColumnHeader As System.Windows.Forms.ColumnHeader
    Private WithEvents statColumnHeader As System.Windows.Forms.ColumnHeader
    Private WithEvents videoTitle As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Private WithEvents tabMain As System.Windows.Forms.TabControl
    Private WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Private WithEvents btnCloseLib As System.Windows.Forms.Button
    Private WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Private WithEvents lvAudioAccessedLib As System.Windows.Forms.ListView
    Private WithEvents lvImageAccessedLib As System.Windows.Forms.ListView
    Private WithEvents ColumnHeader11 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader12 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader13 As System.Windows.Forms.ColumnHeader
    Private WithEvents CHVideoCount As System.Windows.Forms.ColumnHeader
    Private WithEvents CHLOTitle As System.Windows.Forms.ColumnHeader
    Private WithEvents CHLOViewed As System.Windows.Forms.ColumnHeader
    Private WithEvents CHAudioCount As System.Windows.Forms.ColumnHeader
    Private WithEvents CHImageCount As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader14 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader15 As System.Windows.Forms.ColumnHeader
    Private WithEvents ColumnHeader16 As System.Windows.Forms.ColumnHeader
    Private WithEvents lblUsageStatistics As GradientLabel
    Private WithEvents lblImageAccessedUser As GradientLabel
    Private WithEvents lblVideoAccessedUser As GradientLabel
    Private WithEvents lblLearningObjectAccessedUser As GradientLabel
    Private WithEvents lblAudioAccessedUser As GradientLabel
    Private WithEvents lblLastAccessedUser As GradientLabel
    Private WithEvents lblFilterByUser As System.Windows.Forms.Label
    Private WithEvents cmbFilterByUser As System.Windows.Forms.ComboBox
    Private WithEvents lblFilterByDomain As System.Windows.Forms.Label
    Private WithEvents cmbFilterByDomain As System.Windows.Forms.ComboBox
    Private WithEvents tabFilterByUser As System.Windows.Forms.TabPage
    Private WithEvents lvUsageStatistics As System.Windows.Forms.ListView
    Private WithEvents lvImageAccessedUser As System.Windows.Forms.ListView
    Private WithEvents lvVideoAccessedUser As System.Windows.Forms.ListView
    Private WithEvents lvLearningObjectAccessedUser As System.Windows.Forms.ListView
    Private WithEvents lvAudioAccessedUser As System.Windows.Forms.ListView
    Private WithEvents lvLastUseUser As System.Windows.Forms.ListView
    Private WithEvents btnRefresh As System.Windows.Forms.Button
    Private WithEvents btnCloseUser As System.Windows.Forms.Button
    Private WithEvents lblFilterByType As System.Windows.Forms.Label
    Private WithEvents cmbFilterByType As System.Windows.Forms.ComboBox
    Private WithEvents lblDateToUser As System.Windows.Forms.Label
    Private WithEvents lblDateFromUser As System.Windows.Forms.Label
    Private WithEvents lblDateToLib As System.Windows.Forms.Label
    Private WithEvents lblDateFromLib As System.Windows.Forms.Label
    Private WithEvents dtpDateFromUser As System.Windows.Forms.DateTimePicker
    Private WithEvents dtpDateToUser As System.Windows.Forms.DateTimePicker
    Private WithEvents dtpDateFromLib As System.Windows.Forms.DateTimePicker
    Private WithEvents dtpDateToLib As System.Windows.Forms.DateTimePicker
    Private WithEvents grpSeletedObject As System.Windows.Forms.GroupBox
    Private WithEvents lblSelObjectNameTitle As System.Windows.Forms.Label
    Private WithEvents lblSelObjectTypeTitle As System.Windows.Forms.Label
    Private WithEvents lblSelObjectName As System.Windows.Forms.Label
    Private WithEvents lblSelObjectType As System.Windows.Forms.Label
    Private WithEvents tvLibraryRecords As System.Windows.Forms.TreeView
    Private WithEvents tabLibraryRecord As System.Windows.Forms.TabPage
    Private WithEvents lblAudioAccessedLib As GradientLabel
    Private WithEvents lblLibraryRecords As GradientLabel
    Private WithEvents TimerAnimation As System.Windows.Forms.Timer
    Private WithEvents lvLearningObjecAccessedLib As System.Windows.Forms.ListView
    Private WithEvents lblVideoAccessedLib As GradientLabel
    Private WithEvents lvVideoAccessedLib As System.Windows.Forms.ListView
    Private WithEvents lblLearningObjectAccessedLib As GradientLabel
    Private WithEvents lblImageAccessLib As GradientLabel
    Private WithEvents btnExportUser As System.Windows.Forms.Button
    Private WithEvents sfdSaveReport As System.Windows.Forms.SaveFileDialog
    Private WithEvents imgList2 As System.Windows.Forms.ImageList
    Private WithEvents imgLibRecord As System.Windows.Forms.ImageList
    Private WithEvents lblStatusUser As System.Windows.Forms.Label

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            Me.UnregisterControllers()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Loading data. Please wait  ... ")
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UsageReportForm))
        Me.btnRefresh = New System.Windows.Forms.Button
        Me.btnCloseUser = New System.Windows.Forms.Button
        Me.lvUsageStatistics = New System.Windows.Forms.ListView
        Me.titleColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.statColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.cmbFilterByUser = New System.Windows.Forms.ComboBox
        Me.lblFilterByUser = New System.Windows.Forms.Label
        Me.lvVideoAccessedUser = New System.Windows.Forms.ListView
        Me.videoTitle = New System.Windows.Forms.ColumnHeader
        Me.CHVideoCount = New System.Windows.Forms.ColumnHeader
        Me.imgList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.lvLastUseUser = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.lvAudioAccessedUser = New System.Windows.Forms.ListView
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.CHAudioCount = New System.Windows.Forms.ColumnHeader
        Me.lvImageAccessedUser = New System.Windows.Forms.ListView
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.CHImageCount = New System.Windows.Forms.ColumnHeader
        Me.lvLearningObjectAccessedUser = New System.Windows.Forms.ListView
        Me.CHLOTitle = New System.Windows.Forms.ColumnHeader
        Me.CHLOViewed = New System.Windows.Forms.ColumnHeader
        Me.tabMain = New System.Windows.Forms.TabControl
        Me.tabFilterByUser = New System.Windows.Forms.TabPage
        Me.lblStatusUser = New System.Windows.Forms.Label
        Me.btnExportUser = New System.Windows.Forms.Button
        Me.cmbFilterByDomain = New System.Windows.Forms.ComboBox
        Me.lblFilterByDomain = New System.Windows.Forms.Label
        Me.dtpDateToUser = New System.Windows.Forms.DateTimePicker
        Me.lblDateToUser = New System.Windows.Forms.Label
        Me.dtpDateFromUser = New System.Windows.Forms.DateTimePicker
        Me.lblDateFromUser = New System.Windows.Forms.Label
        Me.lblUsageStatistics = New ElvaRia.CvControls.GradientLabel
        Me.lblLearningObjectAccessedUser = New ElvaRia.CvControls.GradientLabel
        Me.lblAudioAccessedUser = New ElvaRia.CvControls.GradientLabel
        Me.lblVideoAccessedUser = New ElvaRia.CvControls.GradientLabel
        Me.lblImageAccessedUser = New ElvaRia.CvControls.GradientLabel
        Me.lblLastAccessedUser = New ElvaRia.CvControls.GradientLabel
        Me.tabLibraryRecord = New System.Windows.Forms.TabPage
        Me.lblLibraryRecords = New ElvaRia.CvControls.GradientLabel
        Me.lblImageAccessLib = New ElvaRia.CvControls.GradientLabel
        Me.lblAudioAccessedLib = New ElvaRia.CvControls.GradientLabel
        Me.lblLearningObjectAccessedLib = New ElvaRia.CvControls.GradientLabel
        Me.lblVideoAccessedLib = New ElvaRia.CvControls.GradientLabel
        Me.dtpDateToLib = New System.Windows.Forms.DateTimePicker
        Me.lblDateToLib = New System.Windows.Forms.Label
        Me.dtpDateFromLib = New System.Windows.Forms.DateTimePicker
        Me.lblDateFromLib = New System.Windows.Forms.Label
        Me.cmbFilterByType = New System.Windows.Forms.ComboBox
        Me.lblFilterByType = New System.Windows.Forms.Label
        Me.btnCloseLib = New System.Windows.Forms.Button
        Me.tvLibraryRecords = New System.Windows.Forms.TreeView
        Me.imgLibRecord = New System.Windows.Forms.ImageList(Me.components)
        Me.lvVideoAccessedLib = New System.Windows.Forms.ListView
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.lvLearningObjecAccessedLib = New System.Windows.Forms.ListView
        Me.ColumnHeader12 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader14 = New System.Windows.Forms.ColumnHeader
        Me.lvAudioAccessedLib = New System.Windows.Forms.ListView
        Me.ColumnHeader13 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader15 = New System.Windows.Forms.ColumnHeader
        Me.lvImageAccessedLib = New System.Windows.Forms.ListView
        Me.ColumnHeader11 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader16 = New System.Windows.Forms.ColumnHeader
        Me.grpSeletedObject = New System.Windows.Forms.GroupBox
        Me.lblSelObjectTypeTitle = New System.Windows.Forms.Label
        Me.lblSelObjectType = New System.Windows.Forms.Label
        Me.lblSelObjectName = New System.Windows.Forms.Label
        Me.lblSelObjectNameTitle = New System.Windows.Forms.Label
        Me.ColumnHeader9 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader10 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
        Me.TimerAnimation = New System.Windows.Forms.Timer(Me.components)
        Me.sfdSaveReport = New System.Windows.Forms.SaveFileDialog
        Me.tabMain.SuspendLayout()
        Me.tabFilterByUser.SuspendLayout()
        Me.tabLibraryRecord.SuspendLayout()
        Me.grpSeletedObject.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefresh.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnRefresh.Location = New System.Drawing.Point(578, 558)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(88, 24)
        Me.btnRefresh.TabIndex = 3
        Me.btnRefresh.Text = "Refresh"
        '
        'btnCloseUser
        '
        Me.btnCloseUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCloseUser.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCloseUser.Location = New System.Drawing.Point(674, 558)
        Me.btnCloseUser.Name = "btnCloseUser"
        Me.btnCloseUser.Size = New System.Drawing.Size(88, 24)
        Me.btnCloseUser.TabIndex = 4
        Me.btnCloseUser.Text = "Close"
        '
        'lvUsageStatistics
        '
        Me.lvUsageStatistics.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvUsageStatistics.BackColor = System.Drawing.Color.White
        Me.lvUsageStatistics.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvUsageStatistics.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.titleColumnHeader, Me.statColumnHeader})
        Me.lvUsageStatistics.FullRowSelect = True
        Me.lvUsageStatistics.GridLines = True
        Me.lvUsageStatistics.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvUsageStatistics.Location = New System.Drawing.Point(24, 128)
        Me.lvUsageStatistics.Name = "lvUsageStatistics"
        Me.lvUsageStatistics.Size = New System.Drawing.Size(352, 118)
        Me.lvUsageStatistics.TabIndex = 12
        Me.lvUsageStatistics.TabStop = False
        Me.lvUsageStatistics.UseCompatibleStateImageBehavior = False
        Me.lvUsageStatistics.View = System.Windows.Forms.View.Details
        '
        'titleColumnHeader
        '
        Me.titleColumnHeader.Text = "Title"
        Me.titleColumnHeader.Width = 240
        '
        'statColumnHeader
        '
        Me.statColumnHeader.Text = "Stat"
        Me.statColumnHeader.Width = 90
        '
        'cmbFilterByUser
        '
        Me.cmbFilterByUser.Location = New System.Drawing.Point(112, 24)
        Me.cmbFilterByUser.Name = "cmbFilterByUser"
        Me.cmbFilterByUser.Size = New System.Drawing.Size(264, 21)
        Me.cmbFilterByUser.TabIndex = 0
        '
        'lblFilterByUser
        '
        Me.lblFilterByUser.Location = New System.Drawing.Point(24, 24)
        Me.lblFilterByUser.Name = "lblFilterByUser"
        Me.lblFilterByUser.Size = New System.Drawing.Size(80, 21)
        Me.lblFilterByUser.TabIndex = 15
        Me.lblFilterByUser.Text = "Filter By User:"
        Me.lblFilterByUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lvVideoAccessedUser
        '
        Me.lvVideoAccessedUser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvVideoAccessedUser.BackColor = System.Drawing.Color.White
        Me.lvVideoAccessedUser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvVideoAccessedUser.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.videoTitle, Me.CHVideoCount})
        Me.lvVideoAccessedUser.FullRowSelect = True
        Me.lvVideoAccessedUser.GridLines = True
        Me.lvVideoAccessedUser.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvVideoAccessedUser.Location = New System.Drawing.Point(24, 272)
        Me.lvVideoAccessedUser.Name = "lvVideoAccessedUser"
        Me.lvVideoAccessedUser.Size = New System.Drawing.Size(352, 118)
        Me.lvVideoAccessedUser.StateImageList = Me.imgList2
        Me.lvVideoAccessedUser.TabIndex = 18
        Me.lvVideoAccessedUser.TabStop = False
        Me.lvVideoAccessedUser.UseCompatibleStateImageBehavior = False
        Me.lvVideoAccessedUser.View = System.Windows.Forms.View.Details
        '
        'videoTitle
        '
        Me.videoTitle.Width = 260
        '
        'CHVideoCount
        '
        Me.CHVideoCount.Width = 70
        '
        'imgList2
        '
        Me.imgList2.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.imgList2.ImageSize = New System.Drawing.Size(9, 9)
        Me.imgList2.TransparentColor = System.Drawing.Color.Transparent
        '
        'lvLastUseUser
        '
        Me.lvLastUseUser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvLastUseUser.BackColor = System.Drawing.Color.White
        Me.lvLastUseUser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvLastUseUser.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lvLastUseUser.FullRowSelect = True
        Me.lvLastUseUser.GridLines = True
        Me.lvLastUseUser.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvLastUseUser.Location = New System.Drawing.Point(408, 416)
        Me.lvLastUseUser.Name = "lvLastUseUser"
        Me.lvLastUseUser.Size = New System.Drawing.Size(344, 118)
        Me.lvLastUseUser.TabIndex = 19
        Me.lvLastUseUser.TabStop = False
        Me.lvLastUseUser.UseCompatibleStateImageBehavior = False
        Me.lvLastUseUser.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Width = 130
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Width = 200
        '
        'lvAudioAccessedUser
        '
        Me.lvAudioAccessedUser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvAudioAccessedUser.BackColor = System.Drawing.Color.White
        Me.lvAudioAccessedUser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvAudioAccessedUser.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3, Me.CHAudioCount})
        Me.lvAudioAccessedUser.FullRowSelect = True
        Me.lvAudioAccessedUser.GridLines = True
        Me.lvAudioAccessedUser.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvAudioAccessedUser.Location = New System.Drawing.Point(24, 416)
        Me.lvAudioAccessedUser.Name = "lvAudioAccessedUser"
        Me.lvAudioAccessedUser.Size = New System.Drawing.Size(352, 118)
        Me.lvAudioAccessedUser.StateImageList = Me.imgList2
        Me.lvAudioAccessedUser.TabIndex = 18
        Me.lvAudioAccessedUser.TabStop = False
        Me.lvAudioAccessedUser.UseCompatibleStateImageBehavior = False
        Me.lvAudioAccessedUser.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Width = 260
        '
        'CHAudioCount
        '
        Me.CHAudioCount.Width = 70
        '
        'lvImageAccessedUser
        '
        Me.lvImageAccessedUser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvImageAccessedUser.BackColor = System.Drawing.Color.White
        Me.lvImageAccessedUser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvImageAccessedUser.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4, Me.CHImageCount})
        Me.lvImageAccessedUser.FullRowSelect = True
        Me.lvImageAccessedUser.GridLines = True
        Me.lvImageAccessedUser.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvImageAccessedUser.Location = New System.Drawing.Point(408, 128)
        Me.lvImageAccessedUser.Name = "lvImageAccessedUser"
        Me.lvImageAccessedUser.Size = New System.Drawing.Size(344, 118)
        Me.lvImageAccessedUser.StateImageList = Me.imgList2
        Me.lvImageAccessedUser.TabIndex = 18
        Me.lvImageAccessedUser.TabStop = False
        Me.lvImageAccessedUser.UseCompatibleStateImageBehavior = False
        Me.lvImageAccessedUser.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Width = 260
        '
        'CHImageCount
        '
        Me.CHImageCount.Width = 70
        '
        'lvLearningObjectAccessedUser
        '
        Me.lvLearningObjectAccessedUser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvLearningObjectAccessedUser.BackColor = System.Drawing.Color.White
        Me.lvLearningObjectAccessedUser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvLearningObjectAccessedUser.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.CHLOTitle, Me.CHLOViewed})
        Me.lvLearningObjectAccessedUser.FullRowSelect = True
        Me.lvLearningObjectAccessedUser.GridLines = True
        Me.lvLearningObjectAccessedUser.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvLearningObjectAccessedUser.Location = New System.Drawing.Point(408, 272)
        Me.lvLearningObjectAccessedUser.Name = "lvLearningObjectAccessedUser"
        Me.lvLearningObjectAccessedUser.Size = New System.Drawing.Size(344, 118)
        Me.lvLearningObjectAccessedUser.TabIndex = 18
        Me.lvLearningObjectAccessedUser.TabStop = False
        Me.lvLearningObjectAccessedUser.UseCompatibleStateImageBehavior = False
        Me.lvLearningObjectAccessedUser.View = System.Windows.Forms.View.Details
        '
        'CHLOTitle
        '
        Me.CHLOTitle.Width = 260
        '
        'CHLOViewed
        '
        Me.CHLOViewed.Width = 70
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me.tabFilterByUser)
        Me.tabMain.Controls.Add(Me.tabLibraryRecord)
        Me.tabMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabMain.Location = New System.Drawing.Point(0, 0)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(786, 620)
        Me.tabMain.TabIndex = 25
        '
        'tabFilterByUser
        '
        Me.tabFilterByUser.Controls.Add(Me.lblStatusUser)
        Me.tabFilterByUser.Controls.Add(Me.btnExportUser)
        Me.tabFilterByUser.Controls.Add(Me.cmbFilterByDomain)
        Me.tabFilterByUser.Controls.Add(Me.lblFilterByDomain)
        Me.tabFilterByUser.Controls.Add(Me.dtpDateToUser)
        Me.tabFilterByUser.Controls.Add(Me.lblDateToUser)
        Me.tabFilterByUser.Controls.Add(Me.dtpDateFromUser)
        Me.tabFilterByUser.Controls.Add(Me.cmbFilterByUser)
        Me.tabFilterByUser.Controls.Add(Me.lblFilterByUser)
        Me.tabFilterByUser.Controls.Add(Me.lblDateFromUser)
        Me.tabFilterByUser.Controls.Add(Me.btnCloseUser)
        Me.tabFilterByUser.Controls.Add(Me.btnRefresh)
        Me.tabFilterByUser.Controls.Add(Me.lvUsageStatistics)
        Me.tabFilterByUser.Controls.Add(Me.lvImageAccessedUser)
        Me.tabFilterByUser.Controls.Add(Me.lvVideoAccessedUser)
        Me.tabFilterByUser.Controls.Add(Me.lvLearningObjectAccessedUser)
        Me.tabFilterByUser.Controls.Add(Me.lvLastUseUser)
        Me.tabFilterByUser.Controls.Add(Me.lvAudioAccessedUser)
        Me.tabFilterByUser.Controls.Add(Me.lblUsageStatistics)
        Me.tabFilterByUser.Controls.Add(Me.lblLearningObjectAccessedUser)
        Me.tabFilterByUser.Controls.Add(Me.lblAudioAccessedUser)
        Me.tabFilterByUser.Controls.Add(Me.lblVideoAccessedUser)
        Me.tabFilterByUser.Controls.Add(Me.lblImageAccessedUser)
        Me.tabFilterByUser.Controls.Add(Me.lblLastAccessedUser)
        Me.tabFilterByUser.Location = New System.Drawing.Point(4, 22)
        Me.tabFilterByUser.Name = "tabFilterByUser"
        Me.tabFilterByUser.Size = New System.Drawing.Size(778, 594)
        Me.tabFilterByUser.TabIndex = 0
        Me.tabFilterByUser.Text = "By User"
        '
        'lblStatusUser
        '
        Me.lblStatusUser.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblStatusUser.Location = New System.Drawing.Point(112, 556)
        Me.lblStatusUser.Name = "lblStatusUser"
        Me.lblStatusUser.Size = New System.Drawing.Size(408, 23)
        Me.lblStatusUser.TabIndex = 37
        Me.lblStatusUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnExportUser
        '
        Me.btnExportUser.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnExportUser.Location = New System.Drawing.Point(24, 552)
        Me.btnExportUser.Name = "btnExportUser"
        Me.btnExportUser.Size = New System.Drawing.Size(75, 23)
        Me.btnExportUser.TabIndex = 36
        Me.btnExportUser.Text = "Export..."
        '
        'cmbFilterByDomain
        '
        Me.cmbFilterByDomain.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFilterByDomain.Location = New System.Drawing.Point(112, 56)
        Me.cmbFilterByDomain.Name = "cmbFilterByDomain"
        Me.cmbFilterByDomain.Size = New System.Drawing.Size(264, 21)
        Me.cmbFilterByDomain.TabIndex = 29
        '
        'lblFilterByDomain
        '
        Me.lblFilterByDomain.Location = New System.Drawing.Point(8, 56)
        Me.lblFilterByDomain.Name = "lblFilterByDomain"
        Me.lblFilterByDomain.Size = New System.Drawing.Size(96, 21)
        Me.lblFilterByDomain.TabIndex = 28
        Me.lblFilterByDomain.Text = "Filter By Domain:"
        Me.lblFilterByDomain.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dtpDateToUser
        '
        Me.dtpDateToUser.Location = New System.Drawing.Point(480, 56)
        Me.dtpDateToUser.Name = "dtpDateToUser"
        Me.dtpDateToUser.Size = New System.Drawing.Size(272, 20)
        Me.dtpDateToUser.TabIndex = 27
        Me.dtpDateToUser.Value = New Date(2006, 7, 1, 17, 2, 0, 0)
        '
        'lblDateToUser
        '
        Me.lblDateToUser.Location = New System.Drawing.Point(416, 56)
        Me.lblDateToUser.Name = "lblDateToUser"
        Me.lblDateToUser.Size = New System.Drawing.Size(56, 21)
        Me.lblDateToUser.TabIndex = 26
        Me.lblDateToUser.Text = "To Date:"
        Me.lblDateToUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpDateFromUser
        '
        Me.dtpDateFromUser.Location = New System.Drawing.Point(480, 24)
        Me.dtpDateFromUser.Name = "dtpDateFromUser"
        Me.dtpDateFromUser.Size = New System.Drawing.Size(272, 20)
        Me.dtpDateFromUser.TabIndex = 25
        Me.dtpDateFromUser.Value = New Date(2006, 7, 1, 15, 39, 0, 0)
        '
        'lblDateFromUser
        '
        Me.lblDateFromUser.Location = New System.Drawing.Point(400, 24)
        Me.lblDateFromUser.Name = "lblDateFromUser"
        Me.lblDateFromUser.Size = New System.Drawing.Size(72, 21)
        Me.lblDateFromUser.TabIndex = 17
        Me.lblDateFromUser.Text = "From Date:"
        Me.lblDateFromUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUsageStatistics
        '
        Me.lblUsageStatistics.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblUsageStatistics.CornerRadius = 0
        Me.lblUsageStatistics.EndColor = System.Drawing.Color.DarkBlue
        Me.lblUsageStatistics.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblUsageStatistics.ForeColor = System.Drawing.Color.White
        Me.lblUsageStatistics.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblUsageStatistics.Location = New System.Drawing.Point(24, 108)
        Me.lblUsageStatistics.Name = "lblUsageStatistics"
        Me.lblUsageStatistics.Size = New System.Drawing.Size(352, 20)
        Me.lblUsageStatistics.TabIndex = 30
        Me.lblUsageStatistics.Text = "[text here]"
        Me.lblUsageStatistics.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLearningObjectAccessedUser
        '
        Me.lblLearningObjectAccessedUser.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblLearningObjectAccessedUser.CornerRadius = 0
        Me.lblLearningObjectAccessedUser.EndColor = System.Drawing.Color.DarkBlue
        Me.lblLearningObjectAccessedUser.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblLearningObjectAccessedUser.ForeColor = System.Drawing.Color.White
        Me.lblLearningObjectAccessedUser.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblLearningObjectAccessedUser.Location = New System.Drawing.Point(408, 252)
        Me.lblLearningObjectAccessedUser.Name = "lblLearningObjectAccessedUser"
        Me.lblLearningObjectAccessedUser.Size = New System.Drawing.Size(344, 20)
        Me.lblLearningObjectAccessedUser.TabIndex = 31
        Me.lblLearningObjectAccessedUser.Text = "[text here]"
        Me.lblLearningObjectAccessedUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAudioAccessedUser
        '
        Me.lblAudioAccessedUser.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblAudioAccessedUser.CornerRadius = 0
        Me.lblAudioAccessedUser.EndColor = System.Drawing.Color.DarkBlue
        Me.lblAudioAccessedUser.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblAudioAccessedUser.ForeColor = System.Drawing.Color.White
        Me.lblAudioAccessedUser.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblAudioAccessedUser.Location = New System.Drawing.Point(24, 396)
        Me.lblAudioAccessedUser.Name = "lblAudioAccessedUser"
        Me.lblAudioAccessedUser.Size = New System.Drawing.Size(352, 20)
        Me.lblAudioAccessedUser.TabIndex = 32
        Me.lblAudioAccessedUser.Text = "[text here]"
        Me.lblAudioAccessedUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVideoAccessedUser
        '
        Me.lblVideoAccessedUser.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblVideoAccessedUser.CornerRadius = 0
        Me.lblVideoAccessedUser.EndColor = System.Drawing.Color.DarkBlue
        Me.lblVideoAccessedUser.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblVideoAccessedUser.ForeColor = System.Drawing.Color.White
        Me.lblVideoAccessedUser.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblVideoAccessedUser.Location = New System.Drawing.Point(24, 252)
        Me.lblVideoAccessedUser.Name = "lblVideoAccessedUser"
        Me.lblVideoAccessedUser.Size = New System.Drawing.Size(352, 20)
        Me.lblVideoAccessedUser.TabIndex = 33
        Me.lblVideoAccessedUser.Text = "[text here]"
        Me.lblVideoAccessedUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblImageAccessedUser
        '
        Me.lblImageAccessedUser.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblImageAccessedUser.CornerRadius = 0
        Me.lblImageAccessedUser.EndColor = System.Drawing.Color.DarkBlue
        Me.lblImageAccessedUser.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblImageAccessedUser.ForeColor = System.Drawing.Color.White
        Me.lblImageAccessedUser.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblImageAccessedUser.Location = New System.Drawing.Point(408, 108)
        Me.lblImageAccessedUser.Name = "lblImageAccessedUser"
        Me.lblImageAccessedUser.Size = New System.Drawing.Size(344, 20)
        Me.lblImageAccessedUser.TabIndex = 34
        Me.lblImageAccessedUser.Text = "[text here]"
        Me.lblImageAccessedUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastAccessedUser
        '
        Me.lblLastAccessedUser.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblLastAccessedUser.CornerRadius = 0
        Me.lblLastAccessedUser.EndColor = System.Drawing.Color.DarkBlue
        Me.lblLastAccessedUser.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblLastAccessedUser.ForeColor = System.Drawing.Color.White
        Me.lblLastAccessedUser.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblLastAccessedUser.Location = New System.Drawing.Point(408, 396)
        Me.lblLastAccessedUser.Name = "lblLastAccessedUser"
        Me.lblLastAccessedUser.Size = New System.Drawing.Size(344, 20)
        Me.lblLastAccessedUser.TabIndex = 35
        Me.lblLastAccessedUser.Text = "[text here]"
        Me.lblLastAccessedUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tabLibraryRecord
        '
        Me.tabLibraryRecord.Controls.Add(Me.lblLibraryRecords)
        Me.tabLibraryRecord.Controls.Add(Me.lblImageAccessLib)
        Me.tabLibraryRecord.Controls.Add(Me.lblAudioAccessedLib)
        Me.tabLibraryRecord.Controls.Add(Me.lblLearningObjectAccessedLib)
        Me.tabLibraryRecord.Controls.Add(Me.lblVideoAccessedLib)
        Me.tabLibraryRecord.Controls.Add(Me.dtpDateToLib)
        Me.tabLibraryRecord.Controls.Add(Me.lblDateToLib)
        Me.tabLibraryRecord.Controls.Add(Me.dtpDateFromLib)
        Me.tabLibraryRecord.Controls.Add(Me.lblDateFromLib)
        Me.tabLibraryRecord.Controls.Add(Me.cmbFilterByType)
        Me.tabLibraryRecord.Controls.Add(Me.lblFilterByType)
        Me.tabLibraryRecord.Controls.Add(Me.btnCloseLib)
        Me.tabLibraryRecord.Controls.Add(Me.tvLibraryRecords)
        Me.tabLibraryRecord.Controls.Add(Me.lvVideoAccessedLib)
        Me.tabLibraryRecord.Controls.Add(Me.lvLearningObjecAccessedLib)
        Me.tabLibraryRecord.Controls.Add(Me.lvAudioAccessedLib)
        Me.tabLibraryRecord.Controls.Add(Me.lvImageAccessedLib)
        Me.tabLibraryRecord.Controls.Add(Me.grpSeletedObject)
        Me.tabLibraryRecord.Location = New System.Drawing.Point(4, 22)
        Me.tabLibraryRecord.Name = "tabLibraryRecord"
        Me.tabLibraryRecord.Size = New System.Drawing.Size(778, 594)
        Me.tabLibraryRecord.TabIndex = 1
        Me.tabLibraryRecord.Text = "By Library Object"
        '
        'lblLibraryRecords
        '
        Me.lblLibraryRecords.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblLibraryRecords.CornerRadius = 0
        Me.lblLibraryRecords.EndColor = System.Drawing.Color.DarkBlue
        Me.lblLibraryRecords.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblLibraryRecords.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblLibraryRecords.Location = New System.Drawing.Point(24, 108)
        Me.lblLibraryRecords.Name = "lblLibraryRecords"
        Me.lblLibraryRecords.Size = New System.Drawing.Size(344, 20)
        Me.lblLibraryRecords.TabIndex = 52
        Me.lblLibraryRecords.Text = "[text here]"
        Me.lblLibraryRecords.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblImageAccessLib
        '
        Me.lblImageAccessLib.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblImageAccessLib.CornerRadius = 0
        Me.lblImageAccessLib.EndColor = System.Drawing.Color.DarkBlue
        Me.lblImageAccessLib.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblImageAccessLib.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblImageAccessLib.Location = New System.Drawing.Point(408, 444)
        Me.lblImageAccessLib.Name = "lblImageAccessLib"
        Me.lblImageAccessLib.Size = New System.Drawing.Size(344, 20)
        Me.lblImageAccessLib.TabIndex = 51
        Me.lblImageAccessLib.Text = "[text here]"
        Me.lblImageAccessLib.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAudioAccessedLib
        '
        Me.lblAudioAccessedLib.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblAudioAccessedLib.CornerRadius = 0
        Me.lblAudioAccessedLib.EndColor = System.Drawing.Color.DarkBlue
        Me.lblAudioAccessedLib.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblAudioAccessedLib.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblAudioAccessedLib.Location = New System.Drawing.Point(408, 332)
        Me.lblAudioAccessedLib.Name = "lblAudioAccessedLib"
        Me.lblAudioAccessedLib.Size = New System.Drawing.Size(344, 20)
        Me.lblAudioAccessedLib.TabIndex = 50
        Me.lblAudioAccessedLib.Text = "[text here]"
        Me.lblAudioAccessedLib.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLearningObjectAccessedLib
        '
        Me.lblLearningObjectAccessedLib.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblLearningObjectAccessedLib.CornerRadius = 0
        Me.lblLearningObjectAccessedLib.EndColor = System.Drawing.Color.DarkBlue
        Me.lblLearningObjectAccessedLib.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblLearningObjectAccessedLib.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblLearningObjectAccessedLib.Location = New System.Drawing.Point(408, 220)
        Me.lblLearningObjectAccessedLib.Name = "lblLearningObjectAccessedLib"
        Me.lblLearningObjectAccessedLib.Size = New System.Drawing.Size(344, 20)
        Me.lblLearningObjectAccessedLib.TabIndex = 49
        Me.lblLearningObjectAccessedLib.Text = "[text here]"
        Me.lblLearningObjectAccessedLib.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVideoAccessedLib
        '
        Me.lblVideoAccessedLib.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblVideoAccessedLib.CornerRadius = 0
        Me.lblVideoAccessedLib.EndColor = System.Drawing.Color.DarkBlue
        Me.lblVideoAccessedLib.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblVideoAccessedLib.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblVideoAccessedLib.Location = New System.Drawing.Point(408, 108)
        Me.lblVideoAccessedLib.Name = "lblVideoAccessedLib"
        Me.lblVideoAccessedLib.Size = New System.Drawing.Size(344, 20)
        Me.lblVideoAccessedLib.TabIndex = 48
        Me.lblVideoAccessedLib.Text = "[text here]"
        Me.lblVideoAccessedLib.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dtpDateToLib
        '
        Me.dtpDateToLib.Location = New System.Drawing.Point(112, 71)
        Me.dtpDateToLib.Name = "dtpDateToLib"
        Me.dtpDateToLib.Size = New System.Drawing.Size(272, 20)
        Me.dtpDateToLib.TabIndex = 41
        '
        'lblDateToLib
        '
        Me.lblDateToLib.Location = New System.Drawing.Point(24, 72)
        Me.lblDateToLib.Name = "lblDateToLib"
        Me.lblDateToLib.Size = New System.Drawing.Size(80, 21)
        Me.lblDateToLib.TabIndex = 40
        Me.lblDateToLib.Text = "To Date:"
        Me.lblDateToLib.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dtpDateFromLib
        '
        Me.dtpDateFromLib.Location = New System.Drawing.Point(112, 44)
        Me.dtpDateFromLib.Name = "dtpDateFromLib"
        Me.dtpDateFromLib.Size = New System.Drawing.Size(272, 20)
        Me.dtpDateFromLib.TabIndex = 39
        Me.dtpDateFromLib.Value = New Date(2006, 8, 10, 15, 39, 56, 159)
        '
        'lblDateFromLib
        '
        Me.lblDateFromLib.Location = New System.Drawing.Point(24, 44)
        Me.lblDateFromLib.Name = "lblDateFromLib"
        Me.lblDateFromLib.Size = New System.Drawing.Size(80, 21)
        Me.lblDateFromLib.TabIndex = 38
        Me.lblDateFromLib.Text = "From Date:"
        Me.lblDateFromLib.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbFilterByType
        '
        Me.cmbFilterByType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFilterByType.Items.AddRange(New Object() {"All", "Audio", "Learning Objects", "Image Collections", "Videos"})
        Me.cmbFilterByType.Location = New System.Drawing.Point(112, 16)
        Me.cmbFilterByType.Name = "cmbFilterByType"
        Me.cmbFilterByType.Size = New System.Drawing.Size(272, 21)
        Me.cmbFilterByType.TabIndex = 25
        '
        'lblFilterByType
        '
        Me.lblFilterByType.Location = New System.Drawing.Point(24, 16)
        Me.lblFilterByType.Name = "lblFilterByType"
        Me.lblFilterByType.Size = New System.Drawing.Size(80, 21)
        Me.lblFilterByType.TabIndex = 29
        Me.lblFilterByType.Text = "Filter By Type:"
        Me.lblFilterByType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnCloseLib
        '
        Me.btnCloseLib.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCloseLib.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCloseLib.Location = New System.Drawing.Point(664, 555)
        Me.btnCloseLib.Name = "btnCloseLib"
        Me.btnCloseLib.Size = New System.Drawing.Size(88, 24)
        Me.btnCloseLib.TabIndex = 28
        Me.btnCloseLib.Text = "Close"
        '
        'tvLibraryRecords
        '
        Me.tvLibraryRecords.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvLibraryRecords.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tvLibraryRecords.Cursor = System.Windows.Forms.Cursors.Default
        Me.tvLibraryRecords.ImageIndex = 0
        Me.tvLibraryRecords.ImageList = Me.imgLibRecord
        Me.tvLibraryRecords.ItemHeight = 32
        Me.tvLibraryRecords.Location = New System.Drawing.Point(24, 128)
        Me.tvLibraryRecords.Name = "tvLibraryRecords"
        TreeNode1.Name = ""
        TreeNode1.Text = "Loading data. Please wait  ... "
        Me.tvLibraryRecords.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode1})
        Me.tvLibraryRecords.SelectedImageIndex = 0
        Me.tvLibraryRecords.ShowRootLines = False
        Me.tvLibraryRecords.Size = New System.Drawing.Size(344, 419)
        Me.tvLibraryRecords.TabIndex = 37
        '
        'imgLibRecord
        '
        Me.imgLibRecord.ImageStream = CType(resources.GetObject("imgLibRecord.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgLibRecord.TransparentColor = System.Drawing.Color.Transparent
        Me.imgLibRecord.Images.SetKeyName(0, "video-icon32x32.png")
        Me.imgLibRecord.Images.SetKeyName(1, "audio-icon32x32.png")
        Me.imgLibRecord.Images.SetKeyName(2, "image-icon32x32.png")
        Me.imgLibRecord.Images.SetKeyName(3, "learning-object-icon32x32.png")
        Me.imgLibRecord.Images.SetKeyName(4, "library-icon32x32.png")
        Me.imgLibRecord.Images.SetKeyName(5, "closed-folder-icon32x32.png")
        Me.imgLibRecord.Images.SetKeyName(6, "open-folder-icon32x32.png")
        '
        'lvVideoAccessedLib
        '
        Me.lvVideoAccessedLib.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvVideoAccessedLib.BackColor = System.Drawing.Color.White
        Me.lvVideoAccessedLib.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvVideoAccessedLib.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader8, Me.ColumnHeader5})
        Me.lvVideoAccessedLib.FullRowSelect = True
        Me.lvVideoAccessedLib.GridLines = True
        Me.lvVideoAccessedLib.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvVideoAccessedLib.Location = New System.Drawing.Point(408, 128)
        Me.lvVideoAccessedLib.Name = "lvVideoAccessedLib"
        Me.lvVideoAccessedLib.Size = New System.Drawing.Size(344, 83)
        Me.lvVideoAccessedLib.TabIndex = 18
        Me.lvVideoAccessedLib.TabStop = False
        Me.lvVideoAccessedLib.UseCompatibleStateImageBehavior = False
        Me.lvVideoAccessedLib.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Width = 280
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Width = 50
        '
        'lvLearningObjecAccessedLib
        '
        Me.lvLearningObjecAccessedLib.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvLearningObjecAccessedLib.BackColor = System.Drawing.Color.White
        Me.lvLearningObjecAccessedLib.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvLearningObjecAccessedLib.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader12, Me.ColumnHeader14})
        Me.lvLearningObjecAccessedLib.FullRowSelect = True
        Me.lvLearningObjecAccessedLib.GridLines = True
        Me.lvLearningObjecAccessedLib.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvLearningObjecAccessedLib.Location = New System.Drawing.Point(408, 240)
        Me.lvLearningObjecAccessedLib.Name = "lvLearningObjecAccessedLib"
        Me.lvLearningObjecAccessedLib.Size = New System.Drawing.Size(344, 83)
        Me.lvLearningObjecAccessedLib.TabIndex = 18
        Me.lvLearningObjecAccessedLib.TabStop = False
        Me.lvLearningObjecAccessedLib.UseCompatibleStateImageBehavior = False
        Me.lvLearningObjecAccessedLib.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Width = 280
        '
        'ColumnHeader14
        '
        Me.ColumnHeader14.Width = 50
        '
        'lvAudioAccessedLib
        '
        Me.lvAudioAccessedLib.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvAudioAccessedLib.BackColor = System.Drawing.Color.White
        Me.lvAudioAccessedLib.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvAudioAccessedLib.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader13, Me.ColumnHeader15})
        Me.lvAudioAccessedLib.FullRowSelect = True
        Me.lvAudioAccessedLib.GridLines = True
        Me.lvAudioAccessedLib.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvAudioAccessedLib.Location = New System.Drawing.Point(408, 352)
        Me.lvAudioAccessedLib.Name = "lvAudioAccessedLib"
        Me.lvAudioAccessedLib.Size = New System.Drawing.Size(344, 83)
        Me.lvAudioAccessedLib.TabIndex = 18
        Me.lvAudioAccessedLib.TabStop = False
        Me.lvAudioAccessedLib.UseCompatibleStateImageBehavior = False
        Me.lvAudioAccessedLib.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader13
        '
        Me.ColumnHeader13.Width = 280
        '
        'ColumnHeader15
        '
        Me.ColumnHeader15.Width = 50
        '
        'lvImageAccessedLib
        '
        Me.lvImageAccessedLib.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvImageAccessedLib.BackColor = System.Drawing.Color.White
        Me.lvImageAccessedLib.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvImageAccessedLib.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader11, Me.ColumnHeader16})
        Me.lvImageAccessedLib.FullRowSelect = True
        Me.lvImageAccessedLib.GridLines = True
        Me.lvImageAccessedLib.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvImageAccessedLib.Location = New System.Drawing.Point(408, 464)
        Me.lvImageAccessedLib.Name = "lvImageAccessedLib"
        Me.lvImageAccessedLib.Size = New System.Drawing.Size(344, 83)
        Me.lvImageAccessedLib.TabIndex = 18
        Me.lvImageAccessedLib.TabStop = False
        Me.lvImageAccessedLib.UseCompatibleStateImageBehavior = False
        Me.lvImageAccessedLib.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader11
        '
        Me.ColumnHeader11.Width = 280
        '
        'ColumnHeader16
        '
        Me.ColumnHeader16.Width = 50
        '
        'grpSeletedObject
        '
        Me.grpSeletedObject.Controls.Add(Me.lblSelObjectTypeTitle)
        Me.grpSeletedObject.Controls.Add(Me.lblSelObjectType)
        Me.grpSeletedObject.Controls.Add(Me.lblSelObjectName)
        Me.grpSeletedObject.Controls.Add(Me.lblSelObjectNameTitle)
        Me.grpSeletedObject.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpSeletedObject.Location = New System.Drawing.Point(408, 12)
        Me.grpSeletedObject.Name = "grpSeletedObject"
        Me.grpSeletedObject.Size = New System.Drawing.Size(352, 80)
        Me.grpSeletedObject.TabIndex = 47
        Me.grpSeletedObject.TabStop = False
        Me.grpSeletedObject.Text = "Selected Object"
        '
        'lblSelObjectTypeTitle
        '
        Me.lblSelObjectTypeTitle.Location = New System.Drawing.Point(8, 48)
        Me.lblSelObjectTypeTitle.Name = "lblSelObjectTypeTitle"
        Me.lblSelObjectTypeTitle.Size = New System.Drawing.Size(40, 20)
        Me.lblSelObjectTypeTitle.TabIndex = 0
        Me.lblSelObjectTypeTitle.Text = "Type:"
        '
        'lblSelObjectType
        '
        Me.lblSelObjectType.Location = New System.Drawing.Point(48, 48)
        Me.lblSelObjectType.Name = "lblSelObjectType"
        Me.lblSelObjectType.Size = New System.Drawing.Size(296, 20)
        Me.lblSelObjectType.TabIndex = 3
        '
        'lblSelObjectName
        '
        Me.lblSelObjectName.Location = New System.Drawing.Point(48, 24)
        Me.lblSelObjectName.Name = "lblSelObjectName"
        Me.lblSelObjectName.Size = New System.Drawing.Size(296, 14)
        Me.lblSelObjectName.TabIndex = 2
        '
        'lblSelObjectNameTitle
        '
        Me.lblSelObjectNameTitle.Location = New System.Drawing.Point(8, 24)
        Me.lblSelObjectNameTitle.Name = "lblSelObjectNameTitle"
        Me.lblSelObjectNameTitle.Size = New System.Drawing.Size(40, 12)
        Me.lblSelObjectNameTitle.TabIndex = 1
        Me.lblSelObjectNameTitle.Text = "Name:"
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Width = 352
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Width = 352
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Width = 352
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Width = 352
        '
        'TimerAnimation
        '
        Me.TimerAnimation.Interval = 15
        '
        'sfdSaveReport
        '
        Me.sfdSaveReport.Filter = "Microsoft Excel *.xls|*.xls"
        '
        'UsageReportForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(786, 620)
        Me.Controls.Add(Me.tabMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(792, 648)
        Me.MinimumSize = New System.Drawing.Size(792, 648)
        Me.Name = "UsageReportForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ElvaRia Publisher Usage Report"
        Me.tabMain.ResumeLayout(False)
        Me.tabFilterByUser.ResumeLayout(False)
        Me.tabLibraryRecord.ResumeLayout(False)
        Me.grpSeletedObject.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
