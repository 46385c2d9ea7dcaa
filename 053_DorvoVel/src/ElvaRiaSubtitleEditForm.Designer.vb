Partial Class ElvaRiaSubtitleEditForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ElvaRiaSubtitleEditForm))
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.trkProgress = New System.Windows.Forms.TrackBar()
        Me.btnPlayOrPause = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.cmsSubtitleItem = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmsSubtitleItemPlayFromHere = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSubtitleItemPlayCurrentSectionOnly = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSubtitleItemSepPlayback = New System.Windows.Forms.ToolStripSeparator()
        Me.cmsSubtitleItemUpdateTimeWithCurrent = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSubtitleItemSepUpdateTime = New System.Windows.Forms.ToolStripSeparator()
        Me.cmsSubtitleItemAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSubtitleItemSplit = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSubtitleItemMerge = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSubtitleItemRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsSubtitleItemInsert = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtSubtitlePreview = New System.Windows.Forms.RichTextBox()
        Me.barStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatusInfo = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatusBarImage = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatusBarMessage = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatusBarActivityIndicator = New System.Windows.Forms.ToolStripStatusLabel()
        Me.msEditor = New System.Windows.Forms.MenuStrip()
        Me.miFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileOpenMovieFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileRecentOpenedMovieFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileNoMovieRecentOpened = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileSepRecentOpenedMovie = New System.Windows.Forms.ToolStripSeparator()
        Me.miFileClearRecentOpenedMovies = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileSepMovieOpen = New System.Windows.Forms.ToolStripSeparator()
        Me.miFileNewSubtitleFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileOpenSubtitleFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileRecoverAutoSaveData = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileSepOpen = New System.Windows.Forms.ToolStripSeparator()
        Me.miFileSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileSepSave = New System.Windows.Forms.ToolStripSeparator()
        Me.miFileImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileSepFileLibrary = New System.Windows.Forms.ToolStripSeparator()
        Me.miFilePreferenceOption = New System.Windows.Forms.ToolStripMenuItem()
        Me.miFileSepFilePreference = New System.Windows.Forms.ToolStripSeparator()
        Me.miFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.miEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.miEditSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.miEditClearSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.miEditSelection = New System.Windows.Forms.ToolStripSeparator()
        Me.miEditCreateNewSubtitleItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.miEditSaveCreatedItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.miEditSaveItem = New System.Windows.Forms.ToolStripSeparator()
        Me.miEditRemoveSelectedSubtitleItems = New System.Windows.Forms.ToolStripMenuItem()
        Me.miOption = New System.Windows.Forms.ToolStripMenuItem()
        Me.miOptionAdjustPlaybackSpeed = New System.Windows.Forms.ToolStripMenuItem()
        Me.miOptionAdjustNavigationSpeed = New System.Windows.Forms.ToolStripMenuItem()
        Me.miOptionSepPlayback = New System.Windows.Forms.ToolStripSeparator()
        Me.miOptionAutoCreateNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.miOptionSepNewItem = New System.Windows.Forms.ToolStripSeparator()
        Me.miOptionResetAllSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.miHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.miHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.lblEndTime = New System.Windows.Forms.Label()
        Me.lblGrbStartTimeTitle = New System.Windows.Forms.Label()
        Me.lblGrbStartTimeEdit = New System.Windows.Forms.LinkLabel()
        Me.lblCurrentTime = New System.Windows.Forms.Label()
        Me.grbSubtitleEdit = New System.Windows.Forms.GroupBox()
        Me.txtSubtitleText = New System.Windows.Forms.RichTextBox()
        Me.lblUndoChanged = New System.Windows.Forms.LinkLabel()
        Me.pnlEndTime = New System.Windows.Forms.Panel()
        Me.lblGrbEndTimeTitle = New System.Windows.Forms.Label()
        Me.lblGrbEndTimeEdit = New System.Windows.Forms.LinkLabel()
        Me.txtEndTimeEdit = New DorvoVel.TimeSelectionBox()
        Me.pnlStartTime = New System.Windows.Forms.Panel()
        Me.txtStartTimeEdit = New DorvoVel.TimeSelectionBox()
        Me.ptbEditMode = New System.Windows.Forms.PictureBox()
        Me.btnSaveEdit = New System.Windows.Forms.Button()
        Me.btnCancelEdit = New System.Windows.Forms.Button()
        Me.grbPlayerAndData = New System.Windows.Forms.GroupBox()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.lblDuration = New System.Windows.Forms.Label()
        Me.lblTimeSeparator = New System.Windows.Forms.Label()
        Me.lblPlayerPanelTitle = New ElvaRia.CvControls.GradientLabel()
        Me.lblPlayerPanelTopMargin = New System.Windows.Forms.Label()
        Me.lblPlaybackSpeedPercentageSign = New System.Windows.Forms.Label()
        Me.cmbPlaybackSpeed = New System.Windows.Forms.ComboBox()
        Me.lblPlaybackSpeedTitle = New System.Windows.Forms.Label()
        Me.btnNxtConflict = New System.Windows.Forms.Button()
        Me.chkRepeatPlaybackSelectedSection = New System.Windows.Forms.CheckBox()
        Me.btnPreConflict = New System.Windows.Forms.Button()
        Me.lblNumOfConflicts = New System.Windows.Forms.Label()
        Me.pnlPlayer = New DorvoVel.DoubleBufferedPanel()
        Me.btnStopPlayingSelectedSection = New System.Windows.Forms.Button()
        Me.txtCurrentTimeEdit = New DorvoVel.TimeSelectionBox()
        Me.imgEditMode = New System.Windows.Forms.ImageList(Me.components)
        Me.dgvSubtitleItem = New System.Windows.Forms.DataGridView()
        Me.dgvSubtitleColStartTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvSubtitleColEndTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvSubtitleColSubtitleText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvSubtitleColItemState = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dsSubtitle = New DorvoVel.CvSubtitleSet()
        Me.pnlInfo = New DorvoVel.InformationPanel()
        Me.pnlVideoDetails = New DorvoVel.VideoDetailPanel()
        CType(Me.trkProgress, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsSubtitleItem.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.msEditor.SuspendLayout()
        Me.grbSubtitleEdit.SuspendLayout()
        Me.pnlEndTime.SuspendLayout()
        Me.pnlStartTime.SuspendLayout()
        CType(Me.ptbEditMode, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbPlayerAndData.SuspendLayout()
        CType(Me.dgvSubtitleItem, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dsSubtitle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'trkProgress
        '
        Me.trkProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.trkProgress.BackColor = System.Drawing.Color.Black
        Me.trkProgress.Location = New System.Drawing.Point(0, 344)
        Me.trkProgress.Name = "trkProgress"
        Me.trkProgress.Size = New System.Drawing.Size(603, 45)
        Me.trkProgress.TabIndex = 2
        Me.trkProgress.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'btnPlayOrPause
        '
        Me.btnPlayOrPause.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPlayOrPause.Location = New System.Drawing.Point(444, 393)
        Me.btnPlayOrPause.Name = "btnPlayOrPause"
        Me.btnPlayOrPause.Size = New System.Drawing.Size(75, 23)
        Me.btnPlayOrPause.TabIndex = 7
        Me.btnPlayOrPause.Text = "Play"
        Me.btnPlayOrPause.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnStop.Location = New System.Drawing.Point(444, 393)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 8
        Me.btnStop.Text = "Stop"
        Me.btnStop.UseVisualStyleBackColor = True
        Me.btnStop.Visible = False
        '
        'cmsSubtitleItem
        '
        Me.cmsSubtitleItem.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmsSubtitleItemPlayFromHere, Me.cmsSubtitleItemPlayCurrentSectionOnly, Me.cmsSubtitleItemSepPlayback, Me.cmsSubtitleItemUpdateTimeWithCurrent, Me.cmsSubtitleItemSepUpdateTime, Me.cmsSubtitleItemAdd, Me.cmsSubtitleItemSplit, Me.cmsSubtitleItemMerge, Me.cmsSubtitleItemRemove, Me.cmsSubtitleItemInsert})
        Me.cmsSubtitleItem.Name = "cmsSubtitleItem"
        Me.cmsSubtitleItem.Size = New System.Drawing.Size(242, 192)
        '
        'cmsSubtitleItemPlayFromHere
        '
        Me.cmsSubtitleItemPlayFromHere.Name = "cmsSubtitleItemPlayFromHere"
        Me.cmsSubtitleItemPlayFromHere.Size = New System.Drawing.Size(241, 22)
        Me.cmsSubtitleItemPlayFromHere.Text = "Play from Here"
        Me.cmsSubtitleItemPlayFromHere.Visible = False
        '
        'cmsSubtitleItemPlayCurrentSectionOnly
        '
        Me.cmsSubtitleItemPlayCurrentSectionOnly.Name = "cmsSubtitleItemPlayCurrentSectionOnly"
        Me.cmsSubtitleItemPlayCurrentSectionOnly.Size = New System.Drawing.Size(241, 22)
        Me.cmsSubtitleItemPlayCurrentSectionOnly.Text = "Play this Section Only"
        Me.cmsSubtitleItemPlayCurrentSectionOnly.Visible = False
        '
        'cmsSubtitleItemSepPlayback
        '
        Me.cmsSubtitleItemSepPlayback.Name = "cmsSubtitleItemSepPlayback"
        Me.cmsSubtitleItemSepPlayback.Size = New System.Drawing.Size(238, 6)
        Me.cmsSubtitleItemSepPlayback.Visible = False
        '
        'cmsSubtitleItemUpdateTimeWithCurrent
        '
        Me.cmsSubtitleItemUpdateTimeWithCurrent.Name = "cmsSubtitleItemUpdateTimeWithCurrent"
        Me.cmsSubtitleItemUpdateTimeWithCurrent.Size = New System.Drawing.Size(241, 22)
        Me.cmsSubtitleItemUpdateTimeWithCurrent.Text = "Update Time with Current Time"
        '
        'cmsSubtitleItemSepUpdateTime
        '
        Me.cmsSubtitleItemSepUpdateTime.Name = "cmsSubtitleItemSepUpdateTime"
        Me.cmsSubtitleItemSepUpdateTime.Size = New System.Drawing.Size(238, 6)
        '
        'cmsSubtitleItemAdd
        '
        Me.cmsSubtitleItemAdd.Name = "cmsSubtitleItemAdd"
        Me.cmsSubtitleItemAdd.Size = New System.Drawing.Size(241, 22)
        Me.cmsSubtitleItemAdd.Text = "Add New Subtitle Item"
        Me.cmsSubtitleItemAdd.Visible = False
        '
        'cmsSubtitleItemSplit
        '
        Me.cmsSubtitleItemSplit.Name = "cmsSubtitleItemSplit"
        Me.cmsSubtitleItemSplit.Size = New System.Drawing.Size(241, 22)
        Me.cmsSubtitleItemSplit.Text = "Split This Item"
        Me.cmsSubtitleItemSplit.Visible = False
        '
        'cmsSubtitleItemMerge
        '
        Me.cmsSubtitleItemMerge.Name = "cmsSubtitleItemMerge"
        Me.cmsSubtitleItemMerge.Size = New System.Drawing.Size(241, 22)
        Me.cmsSubtitleItemMerge.Text = "Merge Selected Items"
        Me.cmsSubtitleItemMerge.Visible = False
        '
        'cmsSubtitleItemRemove
        '
        Me.cmsSubtitleItemRemove.Name = "cmsSubtitleItemRemove"
        Me.cmsSubtitleItemRemove.Size = New System.Drawing.Size(241, 22)
        Me.cmsSubtitleItemRemove.Text = "Remove Selected Items"
        Me.cmsSubtitleItemRemove.Visible = False
        '
        'cmsSubtitleItemInsert
        '
        Me.cmsSubtitleItemInsert.Name = "cmsSubtitleItemInsert"
        Me.cmsSubtitleItemInsert.Size = New System.Drawing.Size(241, 22)
        Me.cmsSubtitleItemInsert.Text = "Insert New Subtitle Here"
        '
        'txtSubtitlePreview
        '
        Me.txtSubtitlePreview.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtSubtitlePreview.BackColor = System.Drawing.Color.Black
        Me.txtSubtitlePreview.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSubtitlePreview.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtSubtitlePreview.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSubtitlePreview.ForeColor = System.Drawing.Color.White
        Me.txtSubtitlePreview.Location = New System.Drawing.Point(0, 286)
        Me.txtSubtitlePreview.Name = "txtSubtitlePreview"
        Me.txtSubtitlePreview.ReadOnly = True
        Me.txtSubtitlePreview.Size = New System.Drawing.Size(603, 72)
        Me.txtSubtitlePreview.TabIndex = 1
        Me.txtSubtitlePreview.Text = ""
        '
        'barStatus
        '
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatusInfo, Me.lblStatusBarImage, Me.lblStatusBarMessage, Me.lblStatusBarActivityIndicator})
        Me.barStatus.Location = New System.Drawing.Point(0, 651)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(1027, 22)
        Me.barStatus.TabIndex = 4
        Me.barStatus.Text = "barStatus"
        Me.barStatus.Visible = False
        '
        'lblStatusInfo
        '
        Me.lblStatusInfo.Name = "lblStatusInfo"
        Me.lblStatusInfo.Size = New System.Drawing.Size(0, 17)
        '
        'lblStatusBarImage
        '
        Me.lblStatusBarImage.Name = "lblStatusBarImage"
        Me.lblStatusBarImage.Size = New System.Drawing.Size(44, 17)
        Me.lblStatusBarImage.Text = "Picture"
        '
        'lblStatusBarMessage
        '
        Me.lblStatusBarMessage.Name = "lblStatusBarMessage"
        Me.lblStatusBarMessage.Size = New System.Drawing.Size(102, 17)
        Me.lblStatusBarMessage.Text = "Status Description"
        '
        'lblStatusBarActivityIndicator
        '
        Me.lblStatusBarActivityIndicator.Name = "lblStatusBarActivityIndicator"
        Me.lblStatusBarActivityIndicator.Size = New System.Drawing.Size(10, 17)
        Me.lblStatusBarActivityIndicator.Text = "."
        '
        'msEditor
        '
        Me.msEditor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miFile, Me.miEdit, Me.miOption, Me.miHelp})
        Me.msEditor.Location = New System.Drawing.Point(0, 0)
        Me.msEditor.Name = "msEditor"
        Me.msEditor.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.msEditor.Size = New System.Drawing.Size(1012, 24)
        Me.msEditor.TabIndex = 0
        Me.msEditor.Text = "ElvaRia Subtitle Editor"
        '
        'miFile
        '
        Me.miFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miFileOpenMovieFile, Me.miFileRecentOpenedMovieFiles, Me.miFileSepMovieOpen, Me.miFileNewSubtitleFile, Me.miFileOpenSubtitleFile, Me.miFileRecoverAutoSaveData, Me.miFileSepOpen, Me.miFileSave, Me.miFileSaveAs, Me.miFileSepSave, Me.miFileImport, Me.miFileExport, Me.miFileSepFileLibrary, Me.miFilePreferenceOption, Me.miFileSepFilePreference, Me.miFileExit})
        Me.miFile.Name = "miFile"
        Me.miFile.Size = New System.Drawing.Size(37, 20)
        Me.miFile.Text = "&File"
        '
        'miFileOpenMovieFile
        '
        Me.miFileOpenMovieFile.Name = "miFileOpenMovieFile"
        Me.miFileOpenMovieFile.Size = New System.Drawing.Size(206, 22)
        Me.miFileOpenMovieFile.Text = "Open Video File..."
        '
        'miFileRecentOpenedMovieFiles
        '
        Me.miFileRecentOpenedMovieFiles.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miFileNoMovieRecentOpened, Me.miFileSepRecentOpenedMovie, Me.miFileClearRecentOpenedMovies})
        Me.miFileRecentOpenedMovieFiles.Name = "miFileRecentOpenedMovieFiles"
        Me.miFileRecentOpenedMovieFiles.Size = New System.Drawing.Size(206, 22)
        Me.miFileRecentOpenedMovieFiles.Text = "Recent Opened Videos"
        '
        'miFileNoMovieRecentOpened
        '
        Me.miFileNoMovieRecentOpened.Name = "miFileNoMovieRecentOpened"
        Me.miFileNoMovieRecentOpened.Size = New System.Drawing.Size(224, 22)
        Me.miFileNoMovieRecentOpened.Text = "(No Video Recently Opened)"
        '
        'miFileSepRecentOpenedMovie
        '
        Me.miFileSepRecentOpenedMovie.Name = "miFileSepRecentOpenedMovie"
        Me.miFileSepRecentOpenedMovie.Size = New System.Drawing.Size(221, 6)
        '
        'miFileClearRecentOpenedMovies
        '
        Me.miFileClearRecentOpenedMovies.Name = "miFileClearRecentOpenedMovies"
        Me.miFileClearRecentOpenedMovies.Size = New System.Drawing.Size(224, 22)
        Me.miFileClearRecentOpenedMovies.Text = "Clear Recent Opened Videos"
        '
        'miFileSepMovieOpen
        '
        Me.miFileSepMovieOpen.Name = "miFileSepMovieOpen"
        Me.miFileSepMovieOpen.Size = New System.Drawing.Size(203, 6)
        '
        'miFileNewSubtitleFile
        '
        Me.miFileNewSubtitleFile.Image = CType(resources.GetObject("miFileNewSubtitleFile.Image"), System.Drawing.Image)
        Me.miFileNewSubtitleFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.miFileNewSubtitleFile.Name = "miFileNewSubtitleFile"
        Me.miFileNewSubtitleFile.Size = New System.Drawing.Size(206, 22)
        Me.miFileNewSubtitleFile.Text = "&New Subtitle File"
        Me.miFileNewSubtitleFile.Visible = False
        '
        'miFileOpenSubtitleFile
        '
        Me.miFileOpenSubtitleFile.Image = CType(resources.GetObject("miFileOpenSubtitleFile.Image"), System.Drawing.Image)
        Me.miFileOpenSubtitleFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.miFileOpenSubtitleFile.Name = "miFileOpenSubtitleFile"
        Me.miFileOpenSubtitleFile.Size = New System.Drawing.Size(206, 22)
        Me.miFileOpenSubtitleFile.Text = "&Import Subtitle File..."
        '
        'miFileRecoverAutoSaveData
        '
        Me.miFileRecoverAutoSaveData.Name = "miFileRecoverAutoSaveData"
        Me.miFileRecoverAutoSaveData.Size = New System.Drawing.Size(206, 22)
        Me.miFileRecoverAutoSaveData.Text = "Recover Auto Saved Data"
        Me.miFileRecoverAutoSaveData.Visible = False
        '
        'miFileSepOpen
        '
        Me.miFileSepOpen.Name = "miFileSepOpen"
        Me.miFileSepOpen.Size = New System.Drawing.Size(203, 6)
        '
        'miFileSave
        '
        Me.miFileSave.Image = CType(resources.GetObject("miFileSave.Image"), System.Drawing.Image)
        Me.miFileSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.miFileSave.Name = "miFileSave"
        Me.miFileSave.Size = New System.Drawing.Size(206, 22)
        Me.miFileSave.Text = "Save"
        '
        'miFileSaveAs
        '
        Me.miFileSaveAs.Name = "miFileSaveAs"
        Me.miFileSaveAs.Size = New System.Drawing.Size(206, 22)
        Me.miFileSaveAs.Text = "Save &As..."
        Me.miFileSaveAs.Visible = False
        '
        'miFileSepSave
        '
        Me.miFileSepSave.Name = "miFileSepSave"
        Me.miFileSepSave.Size = New System.Drawing.Size(203, 6)
        '
        'miFileImport
        '
        Me.miFileImport.Image = CType(resources.GetObject("miFileImport.Image"), System.Drawing.Image)
        Me.miFileImport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.miFileImport.Name = "miFileImport"
        Me.miFileImport.Size = New System.Drawing.Size(206, 22)
        Me.miFileImport.Text = "&Import"
        Me.miFileImport.Visible = False
        '
        'miFileExport
        '
        Me.miFileExport.Name = "miFileExport"
        Me.miFileExport.Size = New System.Drawing.Size(206, 22)
        Me.miFileExport.Text = "&Export to Library"
        Me.miFileExport.Visible = False
        '
        'miFileSepFileLibrary
        '
        Me.miFileSepFileLibrary.Name = "miFileSepFileLibrary"
        Me.miFileSepFileLibrary.Size = New System.Drawing.Size(203, 6)
        Me.miFileSepFileLibrary.Visible = False
        '
        'miFilePreferenceOption
        '
        Me.miFilePreferenceOption.Name = "miFilePreferenceOption"
        Me.miFilePreferenceOption.Size = New System.Drawing.Size(206, 22)
        Me.miFilePreferenceOption.Text = "Preferences..."
        '
        'miFileSepFilePreference
        '
        Me.miFileSepFilePreference.Name = "miFileSepFilePreference"
        Me.miFileSepFilePreference.Size = New System.Drawing.Size(203, 6)
        '
        'miFileExit
        '
        Me.miFileExit.Name = "miFileExit"
        Me.miFileExit.Size = New System.Drawing.Size(206, 22)
        Me.miFileExit.Text = "E&xit"
        '
        'miEdit
        '
        Me.miEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miEditSelectAll, Me.miEditClearSelection, Me.miEditSelection, Me.miEditCreateNewSubtitleItem, Me.miEditSaveCreatedItem, Me.miEditSaveItem, Me.miEditRemoveSelectedSubtitleItems})
        Me.miEdit.Name = "miEdit"
        Me.miEdit.Size = New System.Drawing.Size(39, 20)
        Me.miEdit.Text = "&Edit"
        '
        'miEditSelectAll
        '
        Me.miEditSelectAll.Name = "miEditSelectAll"
        Me.miEditSelectAll.Size = New System.Drawing.Size(263, 22)
        Me.miEditSelectAll.Text = "Select &All Subtitle Items"
        '
        'miEditClearSelection
        '
        Me.miEditClearSelection.Name = "miEditClearSelection"
        Me.miEditClearSelection.Size = New System.Drawing.Size(263, 22)
        Me.miEditClearSelection.Text = "Clear Selection"
        Me.miEditClearSelection.Visible = False
        '
        'miEditSelection
        '
        Me.miEditSelection.Name = "miEditSelection"
        Me.miEditSelection.Size = New System.Drawing.Size(260, 6)
        '
        'miEditCreateNewSubtitleItem
        '
        Me.miEditCreateNewSubtitleItem.Name = "miEditCreateNewSubtitleItem"
        Me.miEditCreateNewSubtitleItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.miEditCreateNewSubtitleItem.Size = New System.Drawing.Size(263, 22)
        Me.miEditCreateNewSubtitleItem.Text = "Create New Subtitle Item"
        Me.miEditCreateNewSubtitleItem.Visible = False
        '
        'miEditSaveCreatedItem
        '
        Me.miEditSaveCreatedItem.Name = "miEditSaveCreatedItem"
        Me.miEditSaveCreatedItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.I), System.Windows.Forms.Keys)
        Me.miEditSaveCreatedItem.Size = New System.Drawing.Size(263, 22)
        Me.miEditSaveCreatedItem.Text = "Save New Subtitle Item"
        Me.miEditSaveCreatedItem.Visible = False
        '
        'miEditSaveItem
        '
        Me.miEditSaveItem.Name = "miEditSaveItem"
        Me.miEditSaveItem.Size = New System.Drawing.Size(260, 6)
        Me.miEditSaveItem.Visible = False
        '
        'miEditRemoveSelectedSubtitleItems
        '
        Me.miEditRemoveSelectedSubtitleItems.Name = "miEditRemoveSelectedSubtitleItems"
        Me.miEditRemoveSelectedSubtitleItems.ShortcutKeyDisplayString = "Del"
        Me.miEditRemoveSelectedSubtitleItems.Size = New System.Drawing.Size(263, 22)
        Me.miEditRemoveSelectedSubtitleItems.Text = "Remove Selected Subtitle Items"
        '
        'miOption
        '
        Me.miOption.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miOptionAdjustPlaybackSpeed, Me.miOptionAdjustNavigationSpeed, Me.miOptionSepPlayback, Me.miOptionAutoCreateNew, Me.miOptionSepNewItem, Me.miOptionResetAllSettings})
        Me.miOption.Name = "miOption"
        Me.miOption.Size = New System.Drawing.Size(61, 20)
        Me.miOption.Text = "&Options"
        Me.miOption.Visible = False
        '
        'miOptionAdjustPlaybackSpeed
        '
        Me.miOptionAdjustPlaybackSpeed.Name = "miOptionAdjustPlaybackSpeed"
        Me.miOptionAdjustPlaybackSpeed.Size = New System.Drawing.Size(236, 22)
        Me.miOptionAdjustPlaybackSpeed.Text = "Adjust Playback Speed..."
        '
        'miOptionAdjustNavigationSpeed
        '
        Me.miOptionAdjustNavigationSpeed.Name = "miOptionAdjustNavigationSpeed"
        Me.miOptionAdjustNavigationSpeed.Size = New System.Drawing.Size(236, 22)
        Me.miOptionAdjustNavigationSpeed.Text = "Adjust Navigation Speed..."
        '
        'miOptionSepPlayback
        '
        Me.miOptionSepPlayback.Name = "miOptionSepPlayback"
        Me.miOptionSepPlayback.Size = New System.Drawing.Size(233, 6)
        '
        'miOptionAutoCreateNew
        '
        Me.miOptionAutoCreateNew.CheckOnClick = True
        Me.miOptionAutoCreateNew.Name = "miOptionAutoCreateNew"
        Me.miOptionAutoCreateNew.Size = New System.Drawing.Size(236, 22)
        Me.miOptionAutoCreateNew.Text = "Auto Create New after  Adding"
        '
        'miOptionSepNewItem
        '
        Me.miOptionSepNewItem.Name = "miOptionSepNewItem"
        Me.miOptionSepNewItem.Size = New System.Drawing.Size(233, 6)
        '
        'miOptionResetAllSettings
        '
        Me.miOptionResetAllSettings.Name = "miOptionResetAllSettings"
        Me.miOptionResetAllSettings.Size = New System.Drawing.Size(236, 22)
        Me.miOptionResetAllSettings.Text = "Reset All Settings"
        '
        'miHelp
        '
        Me.miHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miHelpAbout})
        Me.miHelp.Name = "miHelp"
        Me.miHelp.Size = New System.Drawing.Size(44, 20)
        Me.miHelp.Text = "&Help"
        Me.miHelp.Visible = False
        '
        'miHelpAbout
        '
        Me.miHelpAbout.Name = "miHelpAbout"
        Me.miHelpAbout.Size = New System.Drawing.Size(247, 22)
        Me.miHelpAbout.Text = "&About ElvaRia Subtitle Editor..."
        '
        'lblStartTime
        '
        Me.lblStartTime.Location = New System.Drawing.Point(46, 3)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(111, 16)
        Me.lblStartTime.TabIndex = 1
        '
        'lblEndTime
        '
        Me.lblEndTime.Location = New System.Drawing.Point(42, 3)
        Me.lblEndTime.Name = "lblEndTime"
        Me.lblEndTime.Size = New System.Drawing.Size(111, 16)
        Me.lblEndTime.TabIndex = 1
        '
        'lblGrbStartTimeTitle
        '
        Me.lblGrbStartTimeTitle.AutoSize = True
        Me.lblGrbStartTimeTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGrbStartTimeTitle.Location = New System.Drawing.Point(6, 3)
        Me.lblGrbStartTimeTitle.Name = "lblGrbStartTimeTitle"
        Me.lblGrbStartTimeTitle.Size = New System.Drawing.Size(38, 13)
        Me.lblGrbStartTimeTitle.TabIndex = 0
        Me.lblGrbStartTimeTitle.Text = "Start:"
        '
        'lblGrbStartTimeEdit
        '
        Me.lblGrbStartTimeEdit.AutoSize = True
        Me.lblGrbStartTimeEdit.Location = New System.Drawing.Point(163, 3)
        Me.lblGrbStartTimeEdit.Name = "lblGrbStartTimeEdit"
        Me.lblGrbStartTimeEdit.Size = New System.Drawing.Size(31, 13)
        Me.lblGrbStartTimeEdit.TabIndex = 2
        Me.lblGrbStartTimeEdit.TabStop = True
        Me.lblGrbStartTimeEdit.Text = "[Edit]"
        '
        'lblCurrentTime
        '
        Me.lblCurrentTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblCurrentTime.Location = New System.Drawing.Point(6, 398)
        Me.lblCurrentTime.Name = "lblCurrentTime"
        Me.lblCurrentTime.Size = New System.Drawing.Size(71, 16)
        Me.lblCurrentTime.TabIndex = 3
        Me.lblCurrentTime.Text = "00:00:00.000"
        '
        'grbSubtitleEdit
        '
        Me.grbSubtitleEdit.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbSubtitleEdit.Controls.Add(Me.txtSubtitleText)
        Me.grbSubtitleEdit.Controls.Add(Me.lblUndoChanged)
        Me.grbSubtitleEdit.Controls.Add(Me.pnlEndTime)
        Me.grbSubtitleEdit.Controls.Add(Me.pnlStartTime)
        Me.grbSubtitleEdit.Controls.Add(Me.ptbEditMode)
        Me.grbSubtitleEdit.Controls.Add(Me.btnSaveEdit)
        Me.grbSubtitleEdit.Controls.Add(Me.btnCancelEdit)
        Me.grbSubtitleEdit.Location = New System.Drawing.Point(441, 449)
        Me.grbSubtitleEdit.Name = "grbSubtitleEdit"
        Me.grbSubtitleEdit.Size = New System.Drawing.Size(559, 165)
        Me.grbSubtitleEdit.TabIndex = 0
        Me.grbSubtitleEdit.TabStop = False
        '
        'txtSubtitleText
        '
        Me.txtSubtitleText.AcceptsTab = True
        Me.txtSubtitleText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSubtitleText.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSubtitleText.Location = New System.Drawing.Point(6, 38)
        Me.txtSubtitleText.Name = "txtSubtitleText"
        Me.txtSubtitleText.Size = New System.Drawing.Size(547, 121)
        Me.txtSubtitleText.TabIndex = 3
        Me.txtSubtitleText.TabStop = False
        Me.txtSubtitleText.Text = ""
        '
        'lblUndoChanged
        '
        Me.lblUndoChanged.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUndoChanged.AutoSize = True
        Me.lblUndoChanged.Location = New System.Drawing.Point(484, 16)
        Me.lblUndoChanged.Name = "lblUndoChanged"
        Me.lblUndoChanged.Size = New System.Drawing.Size(33, 13)
        Me.lblUndoChanged.TabIndex = 2
        Me.lblUndoChanged.TabStop = True
        Me.lblUndoChanged.Text = "Undo"
        '
        'pnlEndTime
        '
        Me.pnlEndTime.Controls.Add(Me.lblGrbEndTimeTitle)
        Me.pnlEndTime.Controls.Add(Me.lblGrbEndTimeEdit)
        Me.pnlEndTime.Controls.Add(Me.lblEndTime)
        Me.pnlEndTime.Controls.Add(Me.txtEndTimeEdit)
        Me.pnlEndTime.Location = New System.Drawing.Point(212, 13)
        Me.pnlEndTime.Name = "pnlEndTime"
        Me.pnlEndTime.Size = New System.Drawing.Size(200, 24)
        Me.pnlEndTime.TabIndex = 1
        '
        'lblGrbEndTimeTitle
        '
        Me.lblGrbEndTimeTitle.AutoSize = True
        Me.lblGrbEndTimeTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGrbEndTimeTitle.Location = New System.Drawing.Point(3, 3)
        Me.lblGrbEndTimeTitle.Name = "lblGrbEndTimeTitle"
        Me.lblGrbEndTimeTitle.Size = New System.Drawing.Size(33, 13)
        Me.lblGrbEndTimeTitle.TabIndex = 0
        Me.lblGrbEndTimeTitle.Text = "End:"
        '
        'lblGrbEndTimeEdit
        '
        Me.lblGrbEndTimeEdit.AutoSize = True
        Me.lblGrbEndTimeEdit.Location = New System.Drawing.Point(160, 3)
        Me.lblGrbEndTimeEdit.Name = "lblGrbEndTimeEdit"
        Me.lblGrbEndTimeEdit.Size = New System.Drawing.Size(31, 13)
        Me.lblGrbEndTimeEdit.TabIndex = 2
        Me.lblGrbEndTimeEdit.TabStop = True
        Me.lblGrbEndTimeEdit.Text = "[Edit]"
        '
        'txtEndTimeEdit
        '
        Me.txtEndTimeEdit.BackColor = System.Drawing.Color.Transparent
        Me.txtEndTimeEdit.Location = New System.Drawing.Point(42, 3)
        Me.txtEndTimeEdit.Name = "txtEndTimeEdit"
        Me.txtEndTimeEdit.Size = New System.Drawing.Size(111, 16)
        Me.txtEndTimeEdit.TabIndex = 2
        Me.txtEndTimeEdit.Time = System.TimeSpan.Parse("00:00:00")
        Me.txtEndTimeEdit.TimeTicks = CType(0, Long)
        '
        'pnlStartTime
        '
        Me.pnlStartTime.Controls.Add(Me.lblGrbStartTimeEdit)
        Me.pnlStartTime.Controls.Add(Me.lblGrbStartTimeTitle)
        Me.pnlStartTime.Controls.Add(Me.lblStartTime)
        Me.pnlStartTime.Controls.Add(Me.txtStartTimeEdit)
        Me.pnlStartTime.Location = New System.Drawing.Point(6, 13)
        Me.pnlStartTime.Name = "pnlStartTime"
        Me.pnlStartTime.Size = New System.Drawing.Size(200, 24)
        Me.pnlStartTime.TabIndex = 0
        '
        'txtStartTimeEdit
        '
        Me.txtStartTimeEdit.BackColor = System.Drawing.Color.Transparent
        Me.txtStartTimeEdit.Location = New System.Drawing.Point(46, 3)
        Me.txtStartTimeEdit.Name = "txtStartTimeEdit"
        Me.txtStartTimeEdit.Size = New System.Drawing.Size(111, 16)
        Me.txtStartTimeEdit.TabIndex = 3
        Me.txtStartTimeEdit.Time = System.TimeSpan.Parse("00:00:00")
        Me.txtStartTimeEdit.TimeTicks = CType(0, Long)
        '
        'ptbEditMode
        '
        Me.ptbEditMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ptbEditMode.Location = New System.Drawing.Point(523, 8)
        Me.ptbEditMode.Name = "ptbEditMode"
        Me.ptbEditMode.Size = New System.Drawing.Size(30, 30)
        Me.ptbEditMode.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.ptbEditMode.TabIndex = 7
        Me.ptbEditMode.TabStop = False
        '
        'btnSaveEdit
        '
        Me.btnSaveEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveEdit.Location = New System.Drawing.Point(397, 136)
        Me.btnSaveEdit.Name = "btnSaveEdit"
        Me.btnSaveEdit.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveEdit.TabIndex = 5
        Me.btnSaveEdit.Text = "&Update"
        Me.btnSaveEdit.UseVisualStyleBackColor = True
        Me.btnSaveEdit.Visible = False
        '
        'btnCancelEdit
        '
        Me.btnCancelEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancelEdit.Location = New System.Drawing.Point(478, 136)
        Me.btnCancelEdit.Name = "btnCancelEdit"
        Me.btnCancelEdit.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelEdit.TabIndex = 6
        Me.btnCancelEdit.Text = "&Undo"
        Me.btnCancelEdit.UseVisualStyleBackColor = True
        Me.btnCancelEdit.Visible = False
        '
        'grbPlayerAndData
        '
        Me.grbPlayerAndData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grbPlayerAndData.BackColor = System.Drawing.Color.White
        Me.grbPlayerAndData.Controls.Add(Me.btnRefresh)
        Me.grbPlayerAndData.Controls.Add(Me.lblDuration)
        Me.grbPlayerAndData.Controls.Add(Me.lblTimeSeparator)
        Me.grbPlayerAndData.Controls.Add(Me.trkProgress)
        Me.grbPlayerAndData.Controls.Add(Me.txtSubtitlePreview)
        Me.grbPlayerAndData.Controls.Add(Me.lblPlayerPanelTitle)
        Me.grbPlayerAndData.Controls.Add(Me.btnPlayOrPause)
        Me.grbPlayerAndData.Controls.Add(Me.lblPlayerPanelTopMargin)
        Me.grbPlayerAndData.Controls.Add(Me.btnStop)
        Me.grbPlayerAndData.Controls.Add(Me.lblPlaybackSpeedPercentageSign)
        Me.grbPlayerAndData.Controls.Add(Me.cmbPlaybackSpeed)
        Me.grbPlayerAndData.Controls.Add(Me.lblPlaybackSpeedTitle)
        Me.grbPlayerAndData.Controls.Add(Me.btnNxtConflict)
        Me.grbPlayerAndData.Controls.Add(Me.chkRepeatPlaybackSelectedSection)
        Me.grbPlayerAndData.Controls.Add(Me.btnPreConflict)
        Me.grbPlayerAndData.Controls.Add(Me.lblNumOfConflicts)
        Me.grbPlayerAndData.Controls.Add(Me.pnlPlayer)
        Me.grbPlayerAndData.Controls.Add(Me.btnStopPlayingSelectedSection)
        Me.grbPlayerAndData.Controls.Add(Me.lblCurrentTime)
        Me.grbPlayerAndData.Controls.Add(Me.txtCurrentTimeEdit)
        Me.grbPlayerAndData.Location = New System.Drawing.Point(12, 27)
        Me.grbPlayerAndData.Name = "grbPlayerAndData"
        Me.grbPlayerAndData.Size = New System.Drawing.Size(603, 422)
        Me.grbPlayerAndData.TabIndex = 0
        Me.grbPlayerAndData.TabStop = False
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefresh.Location = New System.Drawing.Point(522, 393)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(75, 23)
        Me.btnRefresh.TabIndex = 20
        Me.btnRefresh.Text = "Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'lblDuration
        '
        Me.lblDuration.Location = New System.Drawing.Point(86, 398)
        Me.lblDuration.Name = "lblDuration"
        Me.lblDuration.Size = New System.Drawing.Size(71, 16)
        Me.lblDuration.TabIndex = 19
        Me.lblDuration.Text = "00:00:00.000"
        '
        'lblTimeSeparator
        '
        Me.lblTimeSeparator.Location = New System.Drawing.Point(76, 398)
        Me.lblTimeSeparator.Name = "lblTimeSeparator"
        Me.lblTimeSeparator.Size = New System.Drawing.Size(10, 16)
        Me.lblTimeSeparator.TabIndex = 18
        Me.lblTimeSeparator.Text = "/"
        '
        'lblPlayerPanelTitle
        '
        Me.lblPlayerPanelTitle.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblPlayerPanelTitle.CornerRadius = 0
        Me.lblPlayerPanelTitle.EndColor = System.Drawing.Color.DarkBlue
        Me.lblPlayerPanelTitle.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblPlayerPanelTitle.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblPlayerPanelTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblPlayerPanelTitle.Name = "lblPlayerPanelTitle"
        Me.lblPlayerPanelTitle.Size = New System.Drawing.Size(603, 20)
        Me.lblPlayerPanelTitle.TabIndex = 17
        Me.lblPlayerPanelTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPlayerPanelTopMargin
        '
        Me.lblPlayerPanelTopMargin.BackColor = System.Drawing.Color.Black
        Me.lblPlayerPanelTopMargin.Location = New System.Drawing.Point(0, 20)
        Me.lblPlayerPanelTopMargin.Name = "lblPlayerPanelTopMargin"
        Me.lblPlayerPanelTopMargin.Size = New System.Drawing.Size(603, 23)
        Me.lblPlayerPanelTopMargin.TabIndex = 16
        Me.lblPlayerPanelTopMargin.Text = "Label1"
        '
        'lblPlaybackSpeedPercentageSign
        '
        Me.lblPlaybackSpeedPercentageSign.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblPlaybackSpeedPercentageSign.AutoSize = True
        Me.lblPlaybackSpeedPercentageSign.Location = New System.Drawing.Point(322, 398)
        Me.lblPlaybackSpeedPercentageSign.Name = "lblPlaybackSpeedPercentageSign"
        Me.lblPlaybackSpeedPercentageSign.Size = New System.Drawing.Size(15, 13)
        Me.lblPlaybackSpeedPercentageSign.TabIndex = 6
        Me.lblPlaybackSpeedPercentageSign.Text = "%"
        '
        'cmbPlaybackSpeed
        '
        Me.cmbPlaybackSpeed.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbPlaybackSpeed.FormattingEnabled = True
        Me.cmbPlaybackSpeed.Items.AddRange(New Object() {"100"})
        Me.cmbPlaybackSpeed.Location = New System.Drawing.Point(278, 395)
        Me.cmbPlaybackSpeed.Name = "cmbPlaybackSpeed"
        Me.cmbPlaybackSpeed.Size = New System.Drawing.Size(43, 21)
        Me.cmbPlaybackSpeed.TabIndex = 5
        Me.cmbPlaybackSpeed.Text = "100"
        '
        'lblPlaybackSpeedTitle
        '
        Me.lblPlaybackSpeedTitle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblPlaybackSpeedTitle.AutoSize = True
        Me.lblPlaybackSpeedTitle.Location = New System.Drawing.Point(195, 398)
        Me.lblPlaybackSpeedTitle.Name = "lblPlaybackSpeedTitle"
        Me.lblPlaybackSpeedTitle.Size = New System.Drawing.Size(77, 13)
        Me.lblPlaybackSpeedTitle.TabIndex = 4
        Me.lblPlaybackSpeedTitle.Text = "Playback Rate"
        '
        'btnNxtConflict
        '
        Me.btnNxtConflict.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnNxtConflict.Location = New System.Drawing.Point(760, 565)
        Me.btnNxtConflict.Name = "btnNxtConflict"
        Me.btnNxtConflict.Size = New System.Drawing.Size(18, 23)
        Me.btnNxtConflict.TabIndex = 12
        Me.btnNxtConflict.Text = ">"
        Me.btnNxtConflict.UseVisualStyleBackColor = True
        Me.btnNxtConflict.Visible = False
        '
        'chkRepeatPlaybackSelectedSection
        '
        Me.chkRepeatPlaybackSelectedSection.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkRepeatPlaybackSelectedSection.AutoSize = True
        Me.chkRepeatPlaybackSelectedSection.Location = New System.Drawing.Point(329, 568)
        Me.chkRepeatPlaybackSelectedSection.Name = "chkRepeatPlaybackSelectedSection"
        Me.chkRepeatPlaybackSelectedSection.Size = New System.Drawing.Size(147, 17)
        Me.chkRepeatPlaybackSelectedSection.TabIndex = 13
        Me.chkRepeatPlaybackSelectedSection.Text = "Repeat Playback Section"
        Me.chkRepeatPlaybackSelectedSection.UseVisualStyleBackColor = True
        Me.chkRepeatPlaybackSelectedSection.Visible = False
        '
        'btnPreConflict
        '
        Me.btnPreConflict.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPreConflict.Location = New System.Drawing.Point(736, 565)
        Me.btnPreConflict.Name = "btnPreConflict"
        Me.btnPreConflict.Size = New System.Drawing.Size(18, 23)
        Me.btnPreConflict.TabIndex = 11
        Me.btnPreConflict.Text = "<"
        Me.btnPreConflict.UseVisualStyleBackColor = True
        Me.btnPreConflict.Visible = False
        '
        'lblNumOfConflicts
        '
        Me.lblNumOfConflicts.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNumOfConflicts.AutoSize = True
        Me.lblNumOfConflicts.Location = New System.Drawing.Point(601, 570)
        Me.lblNumOfConflicts.Name = "lblNumOfConflicts"
        Me.lblNumOfConflicts.Size = New System.Drawing.Size(129, 13)
        Me.lblNumOfConflicts.TabIndex = 10
        Me.lblNumOfConflicts.Text = "Number of Conflicts: 1000"
        Me.lblNumOfConflicts.Visible = False
        '
        'pnlPlayer
        '
        Me.pnlPlayer.BackColor = System.Drawing.Color.Blue
        Me.pnlPlayer.Location = New System.Drawing.Point(0, 41)
        Me.pnlPlayer.Name = "pnlPlayer"
        Me.pnlPlayer.Size = New System.Drawing.Size(603, 245)
        Me.pnlPlayer.TabIndex = 0
        '
        'btnStopPlayingSelectedSection
        '
        Me.btnStopPlayingSelectedSection.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStopPlayingSelectedSection.AutoSize = True
        Me.btnStopPlayingSelectedSection.Location = New System.Drawing.Point(482, 565)
        Me.btnStopPlayingSelectedSection.Name = "btnStopPlayingSelectedSection"
        Me.btnStopPlayingSelectedSection.Size = New System.Drawing.Size(115, 23)
        Me.btnStopPlayingSelectedSection.TabIndex = 0
        Me.btnStopPlayingSelectedSection.Text = "Stop Playing Section"
        Me.btnStopPlayingSelectedSection.UseVisualStyleBackColor = True
        Me.btnStopPlayingSelectedSection.Visible = False
        '
        'txtCurrentTimeEdit
        '
        Me.txtCurrentTimeEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtCurrentTimeEdit.BackColor = System.Drawing.Color.Transparent
        Me.txtCurrentTimeEdit.Location = New System.Drawing.Point(6, 398)
        Me.txtCurrentTimeEdit.Name = "txtCurrentTimeEdit"
        Me.txtCurrentTimeEdit.Size = New System.Drawing.Size(111, 16)
        Me.txtCurrentTimeEdit.TabIndex = 6
        Me.txtCurrentTimeEdit.Time = System.TimeSpan.Parse("00:00:00")
        Me.txtCurrentTimeEdit.TimeTicks = CType(0, Long)
        '
        'imgEditMode
        '
        Me.imgEditMode.ImageStream = CType(resources.GetObject("imgEditMode.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgEditMode.TransparentColor = System.Drawing.Color.Transparent
        If Me.imgEditMode.Images.Count = 0 Then Me.imgEditMode.Images.AddRange(New System.Drawing.Image() {New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16)}) ' blank placeholders: the designer image stream is missing
        Me.imgEditMode.Images.SetKeyName(0, "Symbol - Add.png")
        Me.imgEditMode.Images.SetKeyName(1, "Edit.png")
        '
        'dgvSubtitleItem
        '
        Me.dgvSubtitleItem.AllowUserToAddRows = False
        Me.dgvSubtitleItem.AllowUserToDeleteRows = False
        Me.dgvSubtitleItem.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvSubtitleItem.AutoGenerateColumns = False
        Me.dgvSubtitleItem.BackgroundColor = System.Drawing.Color.DarkGray
        Me.dgvSubtitleItem.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvSubtitleItem.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgvSubtitleItem.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSubtitleItem.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgvSubtitleColStartTime, Me.dgvSubtitleColEndTime, Me.dgvSubtitleColSubtitleText, Me.dgvSubtitleColItemState})
        Me.dgvSubtitleItem.ContextMenuStrip = Me.cmsSubtitleItem
        Me.dgvSubtitleItem.DataMember = "CvSubtitleItem"
        Me.dgvSubtitleItem.DataSource = Me.dsSubtitle
        Me.dgvSubtitleItem.Location = New System.Drawing.Point(621, 27)
        Me.dgvSubtitleItem.Name = "dgvSubtitleItem"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvSubtitleItem.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvSubtitleItem.RowTemplate.Height = 23
        Me.dgvSubtitleItem.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvSubtitleItem.Size = New System.Drawing.Size(379, 422)
        Me.dgvSubtitleItem.TabIndex = 8
        '
        'dgvSubtitleColStartTime
        '
        Me.dgvSubtitleColStartTime.DataPropertyName = "StartTimeString"
        Me.dgvSubtitleColStartTime.HeaderText = "Start Time"
        Me.dgvSubtitleColStartTime.Name = "dgvSubtitleColStartTime"
        Me.dgvSubtitleColStartTime.ReadOnly = True
        Me.dgvSubtitleColStartTime.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgvSubtitleColStartTime.Width = 85
        '
        'dgvSubtitleColEndTime
        '
        Me.dgvSubtitleColEndTime.DataPropertyName = "EndTimeString"
        Me.dgvSubtitleColEndTime.HeaderText = "End Time "
        Me.dgvSubtitleColEndTime.Name = "dgvSubtitleColEndTime"
        Me.dgvSubtitleColEndTime.ReadOnly = True
        Me.dgvSubtitleColEndTime.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgvSubtitleColEndTime.Width = 85
        '
        'dgvSubtitleColSubtitleText
        '
        Me.dgvSubtitleColSubtitleText.DataPropertyName = "Content"
        Me.dgvSubtitleColSubtitleText.HeaderText = "Subtitle"
        Me.dgvSubtitleColSubtitleText.Name = "dgvSubtitleColSubtitleText"
        Me.dgvSubtitleColSubtitleText.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgvSubtitleColSubtitleText.Width = 151
        '
        'dgvSubtitleColItemState
        '
        Me.dgvSubtitleColItemState.DataPropertyName = "ItemState"
        Me.dgvSubtitleColItemState.HeaderText = "State"
        Me.dgvSubtitleColItemState.Name = "dgvSubtitleColItemState"
        Me.dgvSubtitleColItemState.ReadOnly = True
        Me.dgvSubtitleColItemState.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvSubtitleColItemState.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgvSubtitleColItemState.Visible = False
        Me.dgvSubtitleColItemState.Width = 65
        '
        'dsSubtitle
        '
        Me.dsSubtitle.DataSetName = "CvSubtitleSet"
        Me.dsSubtitle.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'pnlInfo
        '
        Me.pnlInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pnlInfo.Location = New System.Drawing.Point(12, 551)
        Me.pnlInfo.Name = "pnlInfo"
        Me.pnlInfo.Size = New System.Drawing.Size(423, 63)
        Me.pnlInfo.TabIndex = 10
        '
        'pnlVideoDetails
        '
        Me.pnlVideoDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pnlVideoDetails.BackColor = System.Drawing.Color.White
        Me.pnlVideoDetails.Location = New System.Drawing.Point(12, 455)
        Me.pnlVideoDetails.Name = "pnlVideoDetails"
        Me.pnlVideoDetails.Size = New System.Drawing.Size(423, 90)
        Me.pnlVideoDetails.TabIndex = 9
        '
        'ElvaRiaSubtitleEditForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1012, 626)
        Me.Controls.Add(Me.grbPlayerAndData)
        Me.Controls.Add(Me.pnlInfo)
        Me.Controls.Add(Me.pnlVideoDetails)
        Me.Controls.Add(Me.msEditor)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.grbSubtitleEdit)
        Me.Controls.Add(Me.dgvSubtitleItem)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(1020, 660)
        Me.Name = "ElvaRiaSubtitleEditForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " "
        CType(Me.trkProgress, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsSubtitleItem.ResumeLayout(False)
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.msEditor.ResumeLayout(False)
        Me.msEditor.PerformLayout()
        Me.grbSubtitleEdit.ResumeLayout(False)
        Me.grbSubtitleEdit.PerformLayout()
        Me.pnlEndTime.ResumeLayout(False)
        Me.pnlEndTime.PerformLayout()
        Me.pnlStartTime.ResumeLayout(False)
        Me.pnlStartTime.PerformLayout()
        CType(Me.ptbEditMode, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbPlayerAndData.ResumeLayout(False)
        Me.grbPlayerAndData.PerformLayout()
        CType(Me.dgvSubtitleItem, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dsSubtitle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
