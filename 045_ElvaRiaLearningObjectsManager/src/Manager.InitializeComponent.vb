Partial Public Class Manager
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Manager))
        Me.tbcSource = New System.Windows.Forms.TabControl
        Me.tabLocal = New System.Windows.Forms.TabPage
        Me.prgLocalProgress = New System.Windows.Forms.ProgressBar
        Me.lblLocalStatus = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.btnLocalLoad = New System.Windows.Forms.Button
        Me.statusIconList = New System.Windows.Forms.ImageList(Me.components)
        Me.txtLocalSource = New System.Windows.Forms.TextBox
        Me.localSourceLabel = New System.Windows.Forms.Label
        Me.btnLocalBrowse = New System.Windows.Forms.Button
        Me.tabBELTS = New System.Windows.Forms.TabPage
        Me.passwordTextBox = New System.Windows.Forms.TextBox
        Me.beltsServerLabel = New System.Windows.Forms.Label
        Me.beltsServerAddressTextBox = New System.Windows.Forms.TextBox
        Me.usernameLabel = New System.Windows.Forms.Label
        Me.usernameTextBox = New System.Windows.Forms.TextBox
        Me.passwordLabel = New System.Windows.Forms.Label
        Me.searchBELTSButton = New System.Windows.Forms.Button
        Me.tabLORAX = New System.Windows.Forms.TabPage
        Me.txtServer = New System.Windows.Forms.TextBox
        Me.ServerAddressLabel = New System.Windows.Forms.Label
        Me.lblStatus = New System.Windows.Forms.Label
        Me.prgLorax = New System.Windows.Forms.ProgressBar
        Me.prgOverallProgress = New System.Windows.Forms.ProgressBar
        Me.lblCompleted = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.btnLoraxConnect = New System.Windows.Forms.Button
        Me.ServerConfigGroup = New System.Windows.Forms.GroupBox
        Me.sourceComboBox = New System.Windows.Forms.ComboBox
        Me.sourceLabel = New System.Windows.Forms.Label
        Me.localSourceProgress = New System.Windows.Forms.Label
        Me.transferRateLabel = New System.Windows.Forms.Label
        Me.beltsFileProgress = New System.Windows.Forms.Label
        Me.localProgressBar = New System.Windows.Forms.ProgressBar
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.cmnuCVCategories = New System.Windows.Forms.ContextMenu
        Me.miNewFolder = New System.Windows.Forms.MenuItem
        Me.miRemoveFolder = New System.Windows.Forms.MenuItem
        Me.miRemoveLO = New System.Windows.Forms.MenuItem
        Me.miDetails = New System.Windows.Forms.MenuItem
        Me.muCancelDownload = New System.Windows.Forms.MenuItem
        Me.treeIconList = New System.Windows.Forms.ImageList(Me.components)
        Me.tmrGUIUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.tbcManager = New System.Windows.Forms.TabControl
        Me.tabOverview = New System.Windows.Forms.TabPage
        Me.ggpbxLOManage = New System.Windows.Forms.GroupBox
        Me.tvCVCategories = New System.Windows.Forms.TreeView
        Me.glElvaRiaLibrary = New ElvaRia.CvControls.GradientLabel
        Me.AssignButton = New System.Windows.Forms.Button
        Me.glLearningObjects = New ElvaRia.CvControls.GradientLabel
        Me.tvObjects = New System.Windows.Forms.TreeView
        Me.lnkRefreshTreeView = New System.Windows.Forms.LinkLabel
        Me.tabSearch = New System.Windows.Forms.TabPage
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.chkAllSources = New System.Windows.Forms.CheckBox
        Me.glSearchResults = New ElvaRia.CvControls.GradientLabel
        Me.Label13 = New System.Windows.Forms.Label
        Me.chkCategories = New System.Windows.Forms.CheckBox
        Me.chkTags = New System.Windows.Forms.CheckBox
        Me.chkLoraxID = New System.Windows.Forms.CheckBox
        Me.chkDescription = New System.Windows.Forms.CheckBox
        Me.chkTitle = New System.Windows.Forms.CheckBox
        Me.lvSearch = New System.Windows.Forms.ListView
        Me.ID = New System.Windows.Forms.ColumnHeader
        Me.Title = New System.Windows.Forms.ColumnHeader
        Me.Category = New System.Windows.Forms.ColumnHeader
        Me.Tags = New System.Windows.Forms.ColumnHeader
        Me.btnSearch = New System.Windows.Forms.Button
        Me.txtSearch = New System.Windows.Forms.TextBox
        Me.tabDetails = New System.Windows.Forms.TabPage
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnDownloadNow = New System.Windows.Forms.Button
        Me.lblTitle = New System.Windows.Forms.Label
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.lvElvaRiaCategories = New System.Windows.Forms.ListView
        Me.categoryid = New System.Windows.Forms.ColumnHeader
        Me.categoryname = New System.Windows.Forms.ColumnHeader
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.lblTags = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtServerAddress = New System.Windows.Forms.TextBox
        Me.lblserveraddress = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtLocalCache = New System.Windows.Forms.TextBox
        Me.txtLoraxID = New System.Windows.Forms.TextBox
        Me.lblVersionDate = New System.Windows.Forms.Label
        Me.txtProducer = New System.Windows.Forms.TextBox
        Me.txtCatalogue = New System.Windows.Forms.TextBox
        Me.txtSubCategories = New System.Windows.Forms.TextBox
        Me.txtTags = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.txtVersionDate = New System.Windows.Forms.TextBox
        Me.txtVersionID = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtCategory = New System.Windows.Forms.TextBox
        Me.lblElvaRiaCategories = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.lblProducer = New System.Windows.Forms.Label
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.lblNodeSelection = New System.Windows.Forms.Label
        Me.btnOKDownload = New System.Windows.Forms.Button
        Me.btnCancelDownload = New System.Windows.Forms.Button
        Me.glElvaRiaLibraryDownload = New ElvaRia.CvControls.GradientLabel
        Me.tvDownload = New System.Windows.Forms.TreeView
        Me.tabDownloads = New System.Windows.Forms.TabPage
        Me.gpbxDownload = New System.Windows.Forms.GroupBox
        Me.glCompletedList = New ElvaRia.CvControls.GradientLabel
        Me.glDownloadList = New ElvaRia.CvControls.GradientLabel
        Me.lvCompleted = New System.Windows.Forms.ListView
        Me.ColumnHeader12 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader13 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader14 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader15 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader16 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader17 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader18 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader19 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader20 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader21 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader22 = New System.Windows.Forms.ColumnHeader
        Me.lvDownloads = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader9 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader11 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader10 = New System.Windows.Forms.ColumnHeader
        Me.TableDownloads = New XPTable.Models.Table
        Me.TableDownloadModel = New XPTable.Models.TableModel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.txtRetry = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtTimeOut = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.btnDownload = New System.Windows.Forms.Button
        Me.llblMoreDetails = New System.Windows.Forms.LinkLabel
        Me.prgDownload = New System.Windows.Forms.ProgressBar
        Me.lblDownloadStatus = New System.Windows.Forms.Label
        Me.cmnuTvObjects = New System.Windows.Forms.ContextMenu
        Me.miObjectDetails = New System.Windows.Forms.MenuItem
        Me.miObjectDownload = New System.Windows.Forms.MenuItem
        Me.cmnuDownloadList = New System.Windows.Forms.ContextMenu
        Me.miRetry = New System.Windows.Forms.MenuItem
        Me.miPause = New System.Windows.Forms.MenuItem
        Me.miResume = New System.Windows.Forms.MenuItem
        Me.miCancel = New System.Windows.Forms.MenuItem
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.objectID = New XPTable.Models.TextColumn
        Me.TextColumn1 = New XPTable.Models.TextColumn
        Me.TextColumn2 = New XPTable.Models.TextColumn
        Me.tbcSource.SuspendLayout()
        Me.tabLocal.SuspendLayout()
        Me.tabBELTS.SuspendLayout()
        Me.tabLORAX.SuspendLayout()
        Me.ServerConfigGroup.SuspendLayout()
        Me.tbcManager.SuspendLayout()
        Me.tabOverview.SuspendLayout()
        Me.ggpbxLOManage.SuspendLayout()
        Me.tabSearch.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.tabDetails.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.tabDownloads.SuspendLayout()
        Me.gpbxDownload.SuspendLayout()
        CType(Me.TableDownloads, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbcSource
        '
        Me.tbcSource.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.tbcSource.Appearance = System.Windows.Forms.TabAppearance.FlatButtons
        Me.tbcSource.Controls.Add(Me.tabLocal)
        Me.tbcSource.Controls.Add(Me.tabBELTS)
        Me.tbcSource.Controls.Add(Me.tabLORAX)
        Me.tbcSource.Location = New System.Drawing.Point(8, 16)
        Me.tbcSource.Name = "tbcSource"
        Me.tbcSource.Padding = New System.Drawing.Point(0, 0)
        Me.tbcSource.SelectedIndex = 0
        Me.tbcSource.Size = New System.Drawing.Size(876, 80)
        Me.tbcSource.TabIndex = 0
        Me.tbcSource.TabStop = False
        '
        'tabLocal
        '
        Me.tabLocal.Controls.Add(Me.prgLocalProgress)
        Me.tabLocal.Controls.Add(Me.lblLocalStatus)
        Me.tabLocal.Controls.Add(Me.Label12)
        Me.tabLocal.Controls.Add(Me.Label15)
        Me.tabLocal.Controls.Add(Me.btnLocalLoad)
        Me.tabLocal.Controls.Add(Me.txtLocalSource)
        Me.tabLocal.Controls.Add(Me.localSourceLabel)
        Me.tabLocal.Controls.Add(Me.btnLocalBrowse)
        Me.tabLocal.Location = New System.Drawing.Point(4, 25)
        Me.tabLocal.Name = "tabLocal"
        Me.tabLocal.Size = New System.Drawing.Size(868, 51)
        Me.tabLocal.TabIndex = 2
        Me.tabLocal.Text = "Local"
        '
        'prgLocalProgress
        '
        Me.prgLocalProgress.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.prgLocalProgress.Location = New System.Drawing.Point(464, 32)
        Me.prgLocalProgress.Name = "prgLocalProgress"
        Me.prgLocalProgress.Size = New System.Drawing.Size(352, 16)
        Me.prgLocalProgress.TabIndex = 42
        '
        'lblLocalStatus
        '
        Me.lblLocalStatus.Location = New System.Drawing.Point(104, 32)
        Me.lblLocalStatus.Name = "lblLocalStatus"
        Me.lblLocalStatus.Size = New System.Drawing.Size(280, 16)
        Me.lblLocalStatus.TabIndex = 41
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(392, 32)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(56, 16)
        Me.Label12.TabIndex = 44
        Me.Label12.Text = "Progress:"
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(0, 32)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(88, 16)
        Me.Label15.TabIndex = 43
        Me.Label15.Text = "Status:"
        '
        'btnLocalLoad
        '
        Me.btnLocalLoad.ImageIndex = 0
        Me.btnLocalLoad.ImageList = Me.statusIconList
        Me.btnLocalLoad.Location = New System.Drawing.Point(376, 6)
        Me.btnLocalLoad.Name = "btnLocalLoad"
        Me.btnLocalLoad.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnLocalLoad.Size = New System.Drawing.Size(21, 21)
        Me.btnLocalLoad.TabIndex = 18
        '
        'statusIconList
        '
        Me.statusIconList.ImageStream = CType(resources.GetObject("statusIconList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.statusIconList.TransparentColor = System.Drawing.Color.Transparent
        Me.statusIconList.Images.SetKeyName(0, "")
        Me.statusIconList.Images.SetKeyName(1, "")
        '
        'txtLocalSource
        '
        Me.txtLocalSource.AllowDrop = True
        Me.txtLocalSource.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLocalSource.Location = New System.Drawing.Point(104, 6)
        Me.txtLocalSource.Name = "txtLocalSource"
        Me.txtLocalSource.Size = New System.Drawing.Size(232, 20)
        Me.txtLocalSource.TabIndex = 3
        '
        'localSourceLabel
        '
        Me.localSourceLabel.Location = New System.Drawing.Point(0, 8)
        Me.localSourceLabel.Name = "localSourceLabel"
        Me.localSourceLabel.Size = New System.Drawing.Size(112, 16)
        Me.localSourceLabel.TabIndex = 17
        Me.localSourceLabel.Text = "Local Source :"
        '
        'btnLocalBrowse
        '
        Me.btnLocalBrowse.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnLocalBrowse.Location = New System.Drawing.Point(344, 6)
        Me.btnLocalBrowse.Name = "btnLocalBrowse"
        Me.btnLocalBrowse.Size = New System.Drawing.Size(21, 21)
        Me.btnLocalBrowse.TabIndex = 4
        Me.btnLocalBrowse.Text = ".."
        '
        'tabBELTS
        '
        Me.tabBELTS.Controls.Add(Me.passwordTextBox)
        Me.tabBELTS.Controls.Add(Me.beltsServerLabel)
        Me.tabBELTS.Controls.Add(Me.beltsServerAddressTextBox)
        Me.tabBELTS.Controls.Add(Me.usernameLabel)
        Me.tabBELTS.Controls.Add(Me.usernameTextBox)
        Me.tabBELTS.Controls.Add(Me.passwordLabel)
        Me.tabBELTS.Controls.Add(Me.searchBELTSButton)
        Me.tabBELTS.Location = New System.Drawing.Point(4, 25)
        Me.tabBELTS.Name = "tabBELTS"
        Me.tabBELTS.Size = New System.Drawing.Size(868, 51)
        Me.tabBELTS.TabIndex = 1
        Me.tabBELTS.Text = "BELTS"
        '
        'passwordTextBox
        '
        Me.passwordTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.passwordTextBox.Location = New System.Drawing.Point(328, 32)
        Me.passwordTextBox.Name = "passwordTextBox"
        Me.passwordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.passwordTextBox.Size = New System.Drawing.Size(144, 20)
        Me.passwordTextBox.TabIndex = 8
        '
        'beltsServerLabel
        '
        Me.beltsServerLabel.Location = New System.Drawing.Point(0, 8)
        Me.beltsServerLabel.Name = "beltsServerLabel"
        Me.beltsServerLabel.Size = New System.Drawing.Size(88, 16)
        Me.beltsServerLabel.TabIndex = 22
        Me.beltsServerLabel.Text = "BELTS Server :"
        '
        'beltsServerAddressTextBox
        '
        Me.beltsServerAddressTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.beltsServerAddressTextBox.Location = New System.Drawing.Point(88, 8)
        Me.beltsServerAddressTextBox.Name = "beltsServerAddressTextBox"
        Me.beltsServerAddressTextBox.Size = New System.Drawing.Size(384, 20)
        Me.beltsServerAddressTextBox.TabIndex = 6
        '
        'usernameLabel
        '
        Me.usernameLabel.Location = New System.Drawing.Point(0, 32)
        Me.usernameLabel.Name = "usernameLabel"
        Me.usernameLabel.Size = New System.Drawing.Size(72, 16)
        Me.usernameLabel.TabIndex = 24
        Me.usernameLabel.Text = "Username :"
        '
        'usernameTextBox
        '
        Me.usernameTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.usernameTextBox.Location = New System.Drawing.Point(88, 32)
        Me.usernameTextBox.Name = "usernameTextBox"
        Me.usernameTextBox.Size = New System.Drawing.Size(144, 20)
        Me.usernameTextBox.TabIndex = 7
        '
        'passwordLabel
        '
        Me.passwordLabel.Location = New System.Drawing.Point(264, 32)
        Me.passwordLabel.Name = "passwordLabel"
        Me.passwordLabel.Size = New System.Drawing.Size(64, 16)
        Me.passwordLabel.TabIndex = 26
        Me.passwordLabel.Text = "Password :"
        '
        'searchBELTSButton
        '
        Me.searchBELTSButton.ImageIndex = 0
        Me.searchBELTSButton.Location = New System.Drawing.Point(488, 8)
        Me.searchBELTSButton.Name = "searchBELTSButton"
        Me.searchBELTSButton.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.searchBELTSButton.Size = New System.Drawing.Size(21, 21)
        Me.searchBELTSButton.TabIndex = 9
        '
        'tabLORAX
        '
        Me.tabLORAX.Controls.Add(Me.txtServer)
        Me.tabLORAX.Controls.Add(Me.ServerAddressLabel)
        Me.tabLORAX.Controls.Add(Me.lblStatus)
        Me.tabLORAX.Controls.Add(Me.prgLorax)
        Me.tabLORAX.Controls.Add(Me.prgOverallProgress)
        Me.tabLORAX.Controls.Add(Me.lblCompleted)
        Me.tabLORAX.Controls.Add(Me.Label14)
        Me.tabLORAX.Controls.Add(Me.Label7)
        Me.tabLORAX.Controls.Add(Me.btnLoraxConnect)
        Me.tabLORAX.Location = New System.Drawing.Point(4, 25)
        Me.tabLORAX.Name = "tabLORAX"
        Me.tabLORAX.Size = New System.Drawing.Size(868, 51)
        Me.tabLORAX.TabIndex = 0
        Me.tabLORAX.Text = "LORAX"
        '
        'txtServer
        '
        Me.txtServer.AllowDrop = True
        Me.txtServer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServer.Location = New System.Drawing.Point(104, 6)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(180, 20)
        Me.txtServer.TabIndex = 10
        Me.txtServer.Text = DEFAULT_LORAX_SERVER_ADDRESS
        '
        'ServerAddressLabel
        '
        Me.ServerAddressLabel.Location = New System.Drawing.Point(0, 8)
        Me.ServerAddressLabel.Name = "ServerAddressLabel"
        Me.ServerAddressLabel.Size = New System.Drawing.Size(112, 16)
        Me.ServerAddressLabel.TabIndex = 4
        Me.ServerAddressLabel.Text = "Server Address :"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(336, 8)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(432, 16)
        Me.lblStatus.TabIndex = 33
        Me.lblStatus.Text = "Not Connected"
        '
        'prgLorax
        '
        Me.prgLorax.Location = New System.Drawing.Point(552, 8)
        Me.prgLorax.Name = "prgLorax"
        Me.prgLorax.Size = New System.Drawing.Size(264, 16)
        Me.prgLorax.TabIndex = 35
        Me.prgLorax.Visible = False
        '
        'prgOverallProgress
        '
        Me.prgOverallProgress.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.prgOverallProgress.Location = New System.Drawing.Point(464, 32)
        Me.prgOverallProgress.Name = "prgOverallProgress"
        Me.prgOverallProgress.Size = New System.Drawing.Size(352, 16)
        Me.prgOverallProgress.TabIndex = 38
        '
        'lblCompleted
        '
        Me.lblCompleted.Location = New System.Drawing.Point(104, 32)
        Me.lblCompleted.Name = "lblCompleted"
        Me.lblCompleted.Size = New System.Drawing.Size(280, 16)
        Me.lblCompleted.TabIndex = 37
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(392, 32)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(56, 16)
        Me.Label14.TabIndex = 40
        Me.Label14.Text = "Progress:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(0, 32)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(88, 16)
        Me.Label7.TabIndex = 39
        Me.Label7.Text = "Status:"
        '
        'btnLoraxConnect
        '
        Me.btnLoraxConnect.ImageIndex = 0
        Me.btnLoraxConnect.ImageList = Me.statusIconList
        Me.btnLoraxConnect.Location = New System.Drawing.Point(304, 5)
        Me.btnLoraxConnect.Name = "btnLoraxConnect"
        Me.btnLoraxConnect.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnLoraxConnect.Size = New System.Drawing.Size(21, 21)
        Me.btnLoraxConnect.TabIndex = 11
        '
        'ServerConfigGroup
        '
        Me.ServerConfigGroup.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.ServerConfigGroup.Controls.Add(Me.sourceComboBox)
        Me.ServerConfigGroup.Controls.Add(Me.sourceLabel)
        Me.ServerConfigGroup.Controls.Add(Me.tbcSource)
        Me.ServerConfigGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ServerConfigGroup.Location = New System.Drawing.Point(8, 8)
        Me.ServerConfigGroup.Name = "ServerConfigGroup"
        Me.ServerConfigGroup.Size = New System.Drawing.Size(888, 104)
        Me.ServerConfigGroup.TabIndex = 1
        Me.ServerConfigGroup.TabStop = False
        Me.ServerConfigGroup.Text = "Learning Objects Source"
        '
        'sourceComboBox
        '
        Me.sourceComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.sourceComboBox.Items.AddRange(New Object() {"LORAX Proxy Server", "Local Source"})
        Me.sourceComboBox.Location = New System.Drawing.Point(116, 16)
        Me.sourceComboBox.Name = "sourceComboBox"
        Me.sourceComboBox.Size = New System.Drawing.Size(180, 21)
        Me.sourceComboBox.TabIndex = 0
        '
        'sourceLabel
        '
        Me.sourceLabel.Location = New System.Drawing.Point(8, 16)
        Me.sourceLabel.Name = "sourceLabel"
        Me.sourceLabel.Size = New System.Drawing.Size(104, 25)
        Me.sourceLabel.TabIndex = 31
        Me.sourceLabel.Text = " Source :"
        Me.sourceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'localSourceProgress
        '
        Me.localSourceProgress.Location = New System.Drawing.Point(560, 32)
        Me.localSourceProgress.Name = "localSourceProgress"
        Me.localSourceProgress.Size = New System.Drawing.Size(120, 14)
        Me.localSourceProgress.TabIndex = 32
        '
        'transferRateLabel
        '
        Me.transferRateLabel.Location = New System.Drawing.Point(808, 120)
        Me.transferRateLabel.Name = "transferRateLabel"
        Me.transferRateLabel.Size = New System.Drawing.Size(80, 16)
        Me.transferRateLabel.TabIndex = 28
        '
        'beltsFileProgress
        '
        Me.beltsFileProgress.Location = New System.Drawing.Point(560, 64)
        Me.beltsFileProgress.Name = "beltsFileProgress"
        Me.beltsFileProgress.Size = New System.Drawing.Size(320, 14)
        Me.beltsFileProgress.TabIndex = 29
        Me.beltsFileProgress.Visible = False
        '
        'localProgressBar
        '
        Me.localProgressBar.Location = New System.Drawing.Point(560, 64)
        Me.localProgressBar.Name = "localProgressBar"
        Me.localProgressBar.Size = New System.Drawing.Size(224, 16)
        Me.localProgressBar.TabIndex = 21
        Me.localProgressBar.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(560, 88)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(224, 16)
        Me.ProgressBar1.TabIndex = 14
        Me.ProgressBar1.Visible = False
        '
        'cmnuCVCategories
        '
        Me.cmnuCVCategories.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.miNewFolder, Me.miRemoveFolder, Me.miRemoveLO, Me.miDetails, Me.muCancelDownload})
        '
        'miNewFolder
        '
        Me.miNewFolder.Index = 0
        Me.miNewFolder.Text = "New Folder"
        '
        'miRemoveFolder
        '
        Me.miRemoveFolder.Index = 1
        Me.miRemoveFolder.Text = "Remove Folder"
        '
        'miRemoveLO
        '
        Me.miRemoveLO.Index = 2
        Me.miRemoveLO.Text = "Remove Learning Object"
        '
        'miDetails
        '
        Me.miDetails.Index = 3
        Me.miDetails.Text = "Details"
        '
        'muCancelDownload
        '
        Me.muCancelDownload.Index = 4
        Me.muCancelDownload.Text = "Cancel Download"
        '
        'treeIconList
        '
        Me.treeIconList.ImageStream = CType(resources.GetObject("treeIconList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.treeIconList.TransparentColor = System.Drawing.Color.Transparent
        Me.treeIconList.Images.SetKeyName(0, "download-complete-icon32x32.png")
        Me.treeIconList.Images.SetKeyName(1, "download-incomplete-icon32x32.png")
        Me.treeIconList.Images.SetKeyName(2, "library-icon32x32.png")
        Me.treeIconList.Images.SetKeyName(3, "closed-folder-icon32x32.png")
        Me.treeIconList.Images.SetKeyName(4, "learning-object-icon32x32.png")
        Me.treeIconList.Images.SetKeyName(5, "open-folder-icon32x32.png")
        '
        'tmrGUIUpdate
        '
        Me.tmrGUIUpdate.Interval = 500
        '
        'tbcManager
        '
        Me.tbcManager.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.tbcManager.Controls.Add(Me.tabOverview)
        Me.tbcManager.Controls.Add(Me.tabSearch)
        Me.tbcManager.Controls.Add(Me.tabDetails)
        Me.tbcManager.Controls.Add(Me.tabDownloads)
        Me.tbcManager.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbcManager.Location = New System.Drawing.Point(8, 120)
        Me.tbcManager.Name = "tbcManager"
        Me.tbcManager.Padding = New System.Drawing.Point(0, 0)
        Me.tbcManager.SelectedIndex = 0
        Me.tbcManager.Size = New System.Drawing.Size(888, 480)
        Me.tbcManager.TabIndex = 20
        '
        'tabOverview
        '
        Me.tabOverview.Controls.Add(Me.ggpbxLOManage)
        Me.tabOverview.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabOverview.Location = New System.Drawing.Point(4, 22)
        Me.tabOverview.Name = "tabOverview"
        Me.tabOverview.Size = New System.Drawing.Size(880, 454)
        Me.tabOverview.TabIndex = 0
        Me.tabOverview.Text = "Overview"
        '
        'ggpbxLOManage
        '
        Me.ggpbxLOManage.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.ggpbxLOManage.Controls.Add(Me.tvCVCategories)
        Me.ggpbxLOManage.Controls.Add(Me.glElvaRiaLibrary)
        Me.ggpbxLOManage.Controls.Add(Me.AssignButton)
        Me.ggpbxLOManage.Controls.Add(Me.glLearningObjects)
        Me.ggpbxLOManage.Controls.Add(Me.tvObjects)
        Me.ggpbxLOManage.Controls.Add(Me.lnkRefreshTreeView)
        Me.ggpbxLOManage.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ggpbxLOManage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.ggpbxLOManage.Location = New System.Drawing.Point(8, 8)
        Me.ggpbxLOManage.Name = "ggpbxLOManage"
        Me.ggpbxLOManage.Size = New System.Drawing.Size(872, 443)
        Me.ggpbxLOManage.TabIndex = 36
        Me.ggpbxLOManage.TabStop = False
        Me.ggpbxLOManage.Text = "Learning Objects Management"
        '
        'tvCVCategories
        '
        Me.tvCVCategories.AllowDrop = True
        Me.tvCVCategories.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.tvCVCategories.HideSelection = False
        Me.tvCVCategories.ImageIndex = 2
        Me.tvCVCategories.ImageList = Me.treeIconList
        Me.tvCVCategories.Location = New System.Drawing.Point(464, 48)
        Me.tvCVCategories.Name = "tvCVCategories"
        Me.tvCVCategories.SelectedImageIndex = 0
        Me.tvCVCategories.ShowRootLines = False
        Me.tvCVCategories.Size = New System.Drawing.Size(400, 387)
        Me.tvCVCategories.TabIndex = 32
        '
        'glElvaRiaLibrary
        '
        Me.glElvaRiaLibrary.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.glElvaRiaLibrary.BeginColor = System.Drawing.Color.DodgerBlue
        Me.glElvaRiaLibrary.CornerRadius = 0
        Me.glElvaRiaLibrary.EndColor = System.Drawing.Color.DarkBlue
        Me.glElvaRiaLibrary.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.glElvaRiaLibrary.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.glElvaRiaLibrary.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.glElvaRiaLibrary.Location = New System.Drawing.Point(464, 24)
        Me.glElvaRiaLibrary.Name = "glElvaRiaLibrary"
        Me.glElvaRiaLibrary.Size = New System.Drawing.Size(400, 23)
        Me.glElvaRiaLibrary.TabIndex = 16
        Me.glElvaRiaLibrary.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AssignButton
        '
        Me.AssignButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.AssignButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.AssignButton.Location = New System.Drawing.Point(412, 198)
        Me.AssignButton.Name = "AssignButton"
        Me.AssignButton.Size = New System.Drawing.Size(46, 40)
        Me.AssignButton.TabIndex = 31
        Me.AssignButton.Text = "Import -->"
        '
        'glLearningObjects
        '
        Me.glLearningObjects.BeginColor = System.Drawing.Color.DodgerBlue
        Me.glLearningObjects.CornerRadius = 0
        Me.glLearningObjects.EndColor = System.Drawing.Color.DarkBlue
        Me.glLearningObjects.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.glLearningObjects.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.glLearningObjects.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.glLearningObjects.Location = New System.Drawing.Point(8, 24)
        Me.glLearningObjects.Name = "glLearningObjects"
        Me.glLearningObjects.Size = New System.Drawing.Size(400, 23)
        Me.glLearningObjects.TabIndex = 17
        Me.glLearningObjects.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tvObjects
        '
        Me.tvObjects.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left)
        Me.tvObjects.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.tvObjects.ImageIndex = 0
        Me.tvObjects.ImageList = Me.treeIconList
        Me.tvObjects.Location = New System.Drawing.Point(8, 48)
        Me.tvObjects.Name = "tvObjects"
        Me.tvObjects.SelectedImageIndex = 2
        Me.tvObjects.ShowRootLines = False
        Me.tvObjects.Size = New System.Drawing.Size(400, 387)
        Me.tvObjects.Sorted = True
        Me.tvObjects.TabIndex = 30
        '
        'lnkRefreshTreeView
        '
        Me.lnkRefreshTreeView.BackColor = System.Drawing.Color.Transparent
        Me.lnkRefreshTreeView.Location = New System.Drawing.Point(784, 8)
        Me.lnkRefreshTreeView.Name = "lnkRefreshTreeView"
        Me.lnkRefreshTreeView.Size = New System.Drawing.Size(104, 23)
        Me.lnkRefreshTreeView.TabIndex = 33
        Me.lnkRefreshTreeView.TabStop = True
        Me.lnkRefreshTreeView.Text = "refresh treeview"
        Me.lnkRefreshTreeView.Visible = False
        '
        'tabSearch
        '
        Me.tabSearch.Controls.Add(Me.GroupBox2)
        Me.tabSearch.Location = New System.Drawing.Point(4, 22)
        Me.tabSearch.Name = "tabSearch"
        Me.tabSearch.Size = New System.Drawing.Size(880, 454)
        Me.tabSearch.TabIndex = 2
        Me.tabSearch.Text = "Search"
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.GroupBox2.Controls.Add(Me.chkAllSources)
        Me.GroupBox2.Controls.Add(Me.glSearchResults)
        Me.GroupBox2.Controls.Add(Me.Label13)
        Me.GroupBox2.Controls.Add(Me.chkCategories)
        Me.GroupBox2.Controls.Add(Me.chkTags)
        Me.GroupBox2.Controls.Add(Me.chkLoraxID)
        Me.GroupBox2.Controls.Add(Me.chkDescription)
        Me.GroupBox2.Controls.Add(Me.chkTitle)
        Me.GroupBox2.Controls.Add(Me.lvSearch)
        Me.GroupBox2.Controls.Add(Me.btnSearch)
        Me.GroupBox2.Controls.Add(Me.txtSearch)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(864, 440)
        Me.GroupBox2.TabIndex = 30
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Search Learning Objects"
        '
        'chkAllSources
        '
        Me.chkAllSources.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chkAllSources.Checked = True
        Me.chkAllSources.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAllSources.Location = New System.Drawing.Point(584, 56)
        Me.chkAllSources.Name = "chkAllSources"
        Me.chkAllSources.Size = New System.Drawing.Size(120, 24)
        Me.chkAllSources.TabIndex = 47
        Me.chkAllSources.Text = "Search All Sources"
        '
        'glSearchResults
        '
        Me.glSearchResults.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.glSearchResults.BeginColor = System.Drawing.Color.DodgerBlue
        Me.glSearchResults.CornerRadius = 0
        Me.glSearchResults.EndColor = System.Drawing.Color.DarkBlue
        Me.glSearchResults.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.glSearchResults.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.glSearchResults.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.glSearchResults.Location = New System.Drawing.Point(8, 88)
        Me.glSearchResults.Name = "glSearchResults"
        Me.glSearchResults.Size = New System.Drawing.Size(840, 23)
        Me.glSearchResults.TabIndex = 29
        Me.glSearchResults.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label13
        '
        Me.Label13.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label13.Location = New System.Drawing.Point(112, 56)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(56, 23)
        Me.Label13.TabIndex = 28
        Me.Label13.Text = "Search in:"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chkCategories
        '
        Me.chkCategories.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chkCategories.Checked = True
        Me.chkCategories.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCategories.Location = New System.Drawing.Point(352, 56)
        Me.chkCategories.Name = "chkCategories"
        Me.chkCategories.Size = New System.Drawing.Size(80, 24)
        Me.chkCategories.TabIndex = 44
        Me.chkCategories.Text = "Categories"
        '
        'chkTags
        '
        Me.chkTags.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chkTags.Checked = True
        Me.chkTags.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTags.Location = New System.Drawing.Point(520, 56)
        Me.chkTags.Name = "chkTags"
        Me.chkTags.Size = New System.Drawing.Size(56, 24)
        Me.chkTags.TabIndex = 46
        Me.chkTags.Text = "Tags"
        '
        'chkLoraxID
        '
        Me.chkLoraxID.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chkLoraxID.Checked = True
        Me.chkLoraxID.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLoraxID.Location = New System.Drawing.Point(184, 56)
        Me.chkLoraxID.Name = "chkLoraxID"
        Me.chkLoraxID.Size = New System.Drawing.Size(80, 24)
        Me.chkLoraxID.TabIndex = 42
        Me.chkLoraxID.Text = "LORAX ID"
        '
        'chkDescription
        '
        Me.chkDescription.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chkDescription.Checked = True
        Me.chkDescription.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDescription.Location = New System.Drawing.Point(440, 56)
        Me.chkDescription.Name = "chkDescription"
        Me.chkDescription.Size = New System.Drawing.Size(80, 24)
        Me.chkDescription.TabIndex = 45
        Me.chkDescription.Text = "Description"
        '
        'chkTitle
        '
        Me.chkTitle.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chkTitle.Checked = True
        Me.chkTitle.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTitle.Location = New System.Drawing.Point(280, 56)
        Me.chkTitle.Name = "chkTitle"
        Me.chkTitle.Size = New System.Drawing.Size(56, 24)
        Me.chkTitle.TabIndex = 43
        Me.chkTitle.Text = "Title"
        '
        'lvSearch
        '
        Me.lvSearch.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.lvSearch.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ID, Me.Title, Me.Category, Me.Tags})
        Me.lvSearch.FullRowSelect = True
        Me.lvSearch.HideSelection = False
        Me.lvSearch.Location = New System.Drawing.Point(8, 112)
        Me.lvSearch.MultiSelect = False
        Me.lvSearch.Name = "lvSearch"
        Me.lvSearch.Size = New System.Drawing.Size(840, 312)
        Me.lvSearch.TabIndex = 50
        Me.lvSearch.UseCompatibleStateImageBehavior = False
        Me.lvSearch.View = System.Windows.Forms.View.Details
        '
        'ID
        '
        Me.ID.Text = "LORAX ID"
        Me.ID.Width = 62
        '
        'Title
        '
        Me.Title.Text = "Title"
        Me.Title.Width = 149
        '
        'Category
        '
        Me.Category.Text = "Category"
        Me.Category.Width = 120
        '
        'Tags
        '
        Me.Tags.Text = "Tags"
        Me.Tags.Width = 228
        '
        'btnSearch
        '
        Me.btnSearch.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btnSearch.Location = New System.Drawing.Point(536, 23)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(80, 23)
        Me.btnSearch.TabIndex = 41
        Me.btnSearch.Text = "Search"
        '
        'txtSearch
        '
        Me.txtSearch.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtSearch.Location = New System.Drawing.Point(248, 24)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(272, 20)
        Me.txtSearch.TabIndex = 40
        '
        'tabDetails
        '
        Me.tabDetails.Controls.Add(Me.GroupBox1)
        Me.tabDetails.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabDetails.Location = New System.Drawing.Point(4, 22)
        Me.tabDetails.Name = "tabDetails"
        Me.tabDetails.Size = New System.Drawing.Size(880, 454)
        Me.tabDetails.TabIndex = 1
        Me.tabDetails.Text = "Details"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.GroupBox1.Controls.Add(Me.btnDownloadNow)
        Me.GroupBox1.Controls.Add(Me.lblTitle)
        Me.GroupBox1.Controls.Add(Me.Panel3)
        Me.GroupBox1.Controls.Add(Me.Panel2)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(864, 440)
        Me.GroupBox1.TabIndex = 55
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Learning Objects Details"
        '
        'btnDownloadNow
        '
        Me.btnDownloadNow.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btnDownloadNow.Enabled = False
        Me.btnDownloadNow.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDownloadNow.Image = CType(resources.GetObject("btnDownloadNow.Image"), System.Drawing.Image)
        Me.btnDownloadNow.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.btnDownloadNow.Location = New System.Drawing.Point(600, 32)
        Me.btnDownloadNow.Name = "btnDownloadNow"
        Me.btnDownloadNow.Size = New System.Drawing.Size(144, 36)
        Me.btnDownloadNow.TabIndex = 50
        Me.btnDownloadNow.Text = "Download    "
        Me.btnDownloadNow.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTitle
        '
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(128, 16)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(464, 56)
        Me.lblTitle.TabIndex = 45
        Me.lblTitle.Text = "No Learning Object Selected"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.lvElvaRiaCategories)
        Me.Panel3.Controls.Add(Me.Label9)
        Me.Panel3.Controls.Add(Me.Label8)
        Me.Panel3.Controls.Add(Me.lblTags)
        Me.Panel3.Controls.Add(Me.Label6)
        Me.Panel3.Controls.Add(Me.txtServerAddress)
        Me.Panel3.Controls.Add(Me.lblserveraddress)
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Controls.Add(Me.txtLocalCache)
        Me.Panel3.Controls.Add(Me.txtLoraxID)
        Me.Panel3.Controls.Add(Me.lblVersionDate)
        Me.Panel3.Controls.Add(Me.txtProducer)
        Me.Panel3.Controls.Add(Me.txtCatalogue)
        Me.Panel3.Controls.Add(Me.txtSubCategories)
        Me.Panel3.Controls.Add(Me.txtTags)
        Me.Panel3.Controls.Add(Me.Label4)
        Me.Panel3.Controls.Add(Me.txtDescription)
        Me.Panel3.Controls.Add(Me.txtVersionDate)
        Me.Panel3.Controls.Add(Me.txtVersionID)
        Me.Panel3.Controls.Add(Me.Label5)
        Me.Panel3.Controls.Add(Me.txtCategory)
        Me.Panel3.Controls.Add(Me.lblElvaRiaCategories)
        Me.Panel3.Controls.Add(Me.Label11)
        Me.Panel3.Controls.Add(Me.lblProducer)
        Me.Panel3.Location = New System.Drawing.Point(8, 72)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(848, 352)
        Me.Panel3.TabIndex = 62
        Me.Panel3.Visible = False
        '
        'lvElvaRiaCategories
        '
        Me.lvElvaRiaCategories.BackColor = System.Drawing.Color.White
        Me.lvElvaRiaCategories.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvElvaRiaCategories.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.categoryid, Me.categoryname})
        Me.lvElvaRiaCategories.FullRowSelect = True
        Me.lvElvaRiaCategories.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvElvaRiaCategories.HideSelection = False
        Me.lvElvaRiaCategories.Location = New System.Drawing.Point(504, 32)
        Me.lvElvaRiaCategories.MultiSelect = False
        Me.lvElvaRiaCategories.Name = "lvElvaRiaCategories"
        Me.lvElvaRiaCategories.Size = New System.Drawing.Size(232, 80)
        Me.lvElvaRiaCategories.TabIndex = 54
        Me.lvElvaRiaCategories.UseCompatibleStateImageBehavior = False
        Me.lvElvaRiaCategories.View = System.Windows.Forms.View.Details
        '
        'categoryid
        '
        Me.categoryid.Width = 0
        '
        'categoryname
        '
        Me.categoryname.Width = 232
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(8, 56)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(100, 23)
        Me.Label9.TabIndex = 6
        Me.Label9.Text = "Sub Categories:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(48, 32)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(64, 16)
        Me.Label8.TabIndex = 5
        Me.Label8.Text = "Category:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTags
        '
        Me.lblTags.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblTags.Location = New System.Drawing.Point(56, 244)
        Me.lblTags.Name = "lblTags"
        Me.lblTags.Size = New System.Drawing.Size(48, 16)
        Me.lblTags.TabIndex = 4
        Me.lblTags.Text = "Tags:"
        Me.lblTags.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(40, 168)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(64, 23)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Description:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtServerAddress
        '
        Me.txtServerAddress.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.txtServerAddress.BackColor = System.Drawing.Color.White
        Me.txtServerAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerAddress.Location = New System.Drawing.Point(120, 284)
        Me.txtServerAddress.Name = "txtServerAddress"
        Me.txtServerAddress.ReadOnly = True
        Me.txtServerAddress.Size = New System.Drawing.Size(232, 20)
        Me.txtServerAddress.TabIndex = 61
        '
        'lblserveraddress
        '
        Me.lblserveraddress.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblserveraddress.Location = New System.Drawing.Point(24, 284)
        Me.lblserveraddress.Name = "lblserveraddress"
        Me.lblserveraddress.Size = New System.Drawing.Size(88, 16)
        Me.lblserveraddress.TabIndex = 50
        Me.lblserveraddress.Text = "Server Address"
        Me.lblserveraddress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label1.Location = New System.Drawing.Point(80, 328)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 23)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "Local Cache:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label1.Visible = False
        '
        'txtLocalCache
        '
        Me.txtLocalCache.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtLocalCache.BackColor = System.Drawing.Color.White
        Me.txtLocalCache.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLocalCache.Location = New System.Drawing.Point(168, 328)
        Me.txtLocalCache.Name = "txtLocalCache"
        Me.txtLocalCache.ReadOnly = True
        Me.txtLocalCache.Size = New System.Drawing.Size(556, 20)
        Me.txtLocalCache.TabIndex = 48
        Me.txtLocalCache.Visible = False
        '
        'txtLoraxID
        '
        Me.txtLoraxID.BackColor = System.Drawing.Color.White
        Me.txtLoraxID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLoraxID.Location = New System.Drawing.Point(120, 8)
        Me.txtLoraxID.Name = "txtLoraxID"
        Me.txtLoraxID.ReadOnly = True
        Me.txtLoraxID.Size = New System.Drawing.Size(232, 20)
        Me.txtLoraxID.TabIndex = 51
        '
        'lblVersionDate
        '
        Me.lblVersionDate.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblVersionDate.Location = New System.Drawing.Point(416, 120)
        Me.lblVersionDate.Name = "lblVersionDate"
        Me.lblVersionDate.Size = New System.Drawing.Size(80, 16)
        Me.lblVersionDate.TabIndex = 9
        Me.lblVersionDate.Text = "Version Date:"
        Me.lblVersionDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProducer
        '
        Me.txtProducer.BackColor = System.Drawing.Color.White
        Me.txtProducer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtProducer.Location = New System.Drawing.Point(504, 144)
        Me.txtProducer.Name = "txtProducer"
        Me.txtProducer.ReadOnly = True
        Me.txtProducer.Size = New System.Drawing.Size(232, 20)
        Me.txtProducer.TabIndex = 58
        '
        'txtCatalogue
        '
        Me.txtCatalogue.BackColor = System.Drawing.Color.White
        Me.txtCatalogue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtCatalogue.Location = New System.Drawing.Point(120, 144)
        Me.txtCatalogue.Name = "txtCatalogue"
        Me.txtCatalogue.ReadOnly = True
        Me.txtCatalogue.Size = New System.Drawing.Size(232, 20)
        Me.txtCatalogue.TabIndex = 57
        '
        'txtSubCategories
        '
        Me.txtSubCategories.BackColor = System.Drawing.Color.White
        Me.txtSubCategories.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSubCategories.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSubCategories.Location = New System.Drawing.Point(120, 56)
        Me.txtSubCategories.Multiline = True
        Me.txtSubCategories.Name = "txtSubCategories"
        Me.txtSubCategories.ReadOnly = True
        Me.txtSubCategories.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSubCategories.Size = New System.Drawing.Size(232, 56)
        Me.txtSubCategories.TabIndex = 53
        '
        'txtTags
        '
        Me.txtTags.Anchor = (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txtTags.BackColor = System.Drawing.Color.White
        Me.txtTags.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTags.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTags.Location = New System.Drawing.Point(120, 244)
        Me.txtTags.Multiline = True
        Me.txtTags.Name = "txtTags"
        Me.txtTags.ReadOnly = True
        Me.txtTags.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTags.Size = New System.Drawing.Size(616, 32)
        Me.txtTags.TabIndex = 60
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(48, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(64, 16)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "LORAX ID:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtDescription
        '
        Me.txtDescription.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.txtDescription.BackColor = System.Drawing.Color.White
        Me.txtDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDescription.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDescription.Location = New System.Drawing.Point(120, 176)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ReadOnly = True
        Me.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDescription.Size = New System.Drawing.Size(616, 72)
        Me.txtDescription.TabIndex = 59
        '
        'txtVersionDate
        '
        Me.txtVersionDate.BackColor = System.Drawing.Color.White
        Me.txtVersionDate.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtVersionDate.Location = New System.Drawing.Point(504, 120)
        Me.txtVersionDate.Name = "txtVersionDate"
        Me.txtVersionDate.ReadOnly = True
        Me.txtVersionDate.Size = New System.Drawing.Size(232, 20)
        Me.txtVersionDate.TabIndex = 56
        '
        'txtVersionID
        '
        Me.txtVersionID.BackColor = System.Drawing.Color.White
        Me.txtVersionID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtVersionID.Location = New System.Drawing.Point(120, 120)
        Me.txtVersionID.Name = "txtVersionID"
        Me.txtVersionID.ReadOnly = True
        Me.txtVersionID.Size = New System.Drawing.Size(232, 20)
        Me.txtVersionID.TabIndex = 55
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(48, 144)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 16)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Catalogue:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtCategory
        '
        Me.txtCategory.BackColor = System.Drawing.Color.White
        Me.txtCategory.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtCategory.Location = New System.Drawing.Point(120, 32)
        Me.txtCategory.Name = "txtCategory"
        Me.txtCategory.ReadOnly = True
        Me.txtCategory.Size = New System.Drawing.Size(232, 20)
        Me.txtCategory.TabIndex = 52
        '
        'lblElvaRiaCategories
        '
        Me.lblElvaRiaCategories.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblElvaRiaCategories.Location = New System.Drawing.Point(376, 32)
        Me.lblElvaRiaCategories.Name = "lblElvaRiaCategories"
        Me.lblElvaRiaCategories.Size = New System.Drawing.Size(120, 16)
        Me.lblElvaRiaCategories.TabIndex = 53
        Me.lblElvaRiaCategories.Text = "ElvaRia Categories:"
        Me.lblElvaRiaCategories.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(40, 120)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(72, 16)
        Me.Label11.TabIndex = 8
        Me.Label11.Text = "Version ID:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblProducer
        '
        Me.lblProducer.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblProducer.Location = New System.Drawing.Point(440, 144)
        Me.lblProducer.Name = "lblProducer"
        Me.lblProducer.Size = New System.Drawing.Size(56, 23)
        Me.lblProducer.TabIndex = 7
        Me.lblProducer.Text = "Producer:"
        Me.lblProducer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Panel2
        '
        Me.Panel2.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.Panel2.Controls.Add(Me.lblNodeSelection)
        Me.Panel2.Controls.Add(Me.btnOKDownload)
        Me.Panel2.Controls.Add(Me.btnCancelDownload)
        Me.Panel2.Controls.Add(Me.glElvaRiaLibraryDownload)
        Me.Panel2.Controls.Add(Me.tvDownload)
        Me.Panel2.Location = New System.Drawing.Point(32, 72)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(744, 352)
        Me.Panel2.TabIndex = 52
        Me.Panel2.Visible = False
        '
        'lblNodeSelection
        '
        Me.lblNodeSelection.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.lblNodeSelection.BackColor = System.Drawing.Color.White
        Me.lblNodeSelection.Location = New System.Drawing.Point(464, 56)
        Me.lblNodeSelection.Name = "lblNodeSelection"
        Me.lblNodeSelection.Size = New System.Drawing.Size(208, 40)
        Me.lblNodeSelection.TabIndex = 21
        '
        'btnOKDownload
        '
        Me.btnOKDownload.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnOKDownload.Location = New System.Drawing.Point(520, 304)
        Me.btnOKDownload.Name = "btnOKDownload"
        Me.btnOKDownload.Size = New System.Drawing.Size(75, 23)
        Me.btnOKDownload.TabIndex = 62
        Me.btnOKDownload.Text = "OK"
        '
        'btnCancelDownload
        '
        Me.btnCancelDownload.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnCancelDownload.Location = New System.Drawing.Point(624, 304)
        Me.btnCancelDownload.Name = "btnCancelDownload"
        Me.btnCancelDownload.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelDownload.TabIndex = 63
        Me.btnCancelDownload.Text = "Cancel"
        '
        'glElvaRiaLibraryDownload
        '
        Me.glElvaRiaLibraryDownload.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.glElvaRiaLibraryDownload.BeginColor = System.Drawing.Color.DodgerBlue
        Me.glElvaRiaLibraryDownload.CornerRadius = 0
        Me.glElvaRiaLibraryDownload.EndColor = System.Drawing.Color.DarkBlue
        Me.glElvaRiaLibraryDownload.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.glElvaRiaLibraryDownload.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.glElvaRiaLibraryDownload.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.glElvaRiaLibraryDownload.Location = New System.Drawing.Point(96, 16)
        Me.glElvaRiaLibraryDownload.Name = "glElvaRiaLibraryDownload"
        Me.glElvaRiaLibraryDownload.Size = New System.Drawing.Size(616, 23)
        Me.glElvaRiaLibraryDownload.TabIndex = 17
        Me.glElvaRiaLibraryDownload.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tvDownload
        '
        Me.tvDownload.AllowDrop = True
        Me.tvDownload.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right
        Me.tvDownload.BackColor = System.Drawing.Color.White
        Me.tvDownload.HideSelection = False
        Me.tvDownload.ImageIndex = 2
        Me.tvDownload.ImageList = Me.treeIconList
        Me.tvDownload.Location = New System.Drawing.Point(96, 39)
        Me.tvDownload.Name = "tvDownload"
        Me.tvDownload.SelectedImageIndex = 0
        Me.tvDownload.ShowRootLines = False
        Me.tvDownload.Size = New System.Drawing.Size(616, 248)
        Me.tvDownload.TabIndex = 13
        '
        'tabDownloads
        '
        Me.tabDownloads.Controls.Add(Me.gpbxDownload)
        Me.tabDownloads.Location = New System.Drawing.Point(4, 22)
        Me.tabDownloads.Name = "tabDownloads"
        Me.tabDownloads.Size = New System.Drawing.Size(880, 454)
        Me.tabDownloads.TabIndex = 3
        Me.tabDownloads.Text = "Downloads"
        '
        'gpbxDownload
        '
        Me.gpbxDownload.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.gpbxDownload.Controls.Add(Me.glCompletedList)
        Me.gpbxDownload.Controls.Add(Me.glDownloadList)
        Me.gpbxDownload.Controls.Add(Me.lvCompleted)
        Me.gpbxDownload.Controls.Add(Me.lvDownloads)
        Me.gpbxDownload.Controls.Add(Me.TableDownloads)
        Me.gpbxDownload.Controls.Add(Me.Panel1)
        Me.gpbxDownload.Controls.Add(Me.btnDownload)
        Me.gpbxDownload.Controls.Add(Me.llblMoreDetails)
        Me.gpbxDownload.Controls.Add(Me.prgDownload)
        Me.gpbxDownload.Controls.Add(Me.lblDownloadStatus)
        Me.gpbxDownload.Location = New System.Drawing.Point(8, 11)
        Me.gpbxDownload.Name = "gpbxDownload"
        Me.gpbxDownload.Size = New System.Drawing.Size(872, 440)
        Me.gpbxDownload.TabIndex = 37
        Me.gpbxDownload.TabStop = False
        Me.gpbxDownload.Text = "Download Status"
        '
        'glCompletedList
        '
        Me.glCompletedList.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.glCompletedList.BeginColor = System.Drawing.Color.DodgerBlue
        Me.glCompletedList.CornerRadius = 0
        Me.glCompletedList.EndColor = System.Drawing.Color.DarkBlue
        Me.glCompletedList.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.glCompletedList.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.glCompletedList.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.glCompletedList.Location = New System.Drawing.Point(8, 256)
        Me.glCompletedList.Name = "glCompletedList"
        Me.glCompletedList.Size = New System.Drawing.Size(856, 23)
        Me.glCompletedList.TabIndex = 19
        Me.glCompletedList.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'glDownloadList
        '
        Me.glDownloadList.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.glDownloadList.BeginColor = System.Drawing.Color.DodgerBlue
        Me.glDownloadList.CornerRadius = 0
        Me.glDownloadList.EndColor = System.Drawing.Color.DarkBlue
        Me.glDownloadList.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.glDownloadList.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.glDownloadList.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.glDownloadList.Location = New System.Drawing.Point(8, 48)
        Me.glDownloadList.Name = "glDownloadList"
        Me.glDownloadList.Size = New System.Drawing.Size(856, 23)
        Me.glDownloadList.TabIndex = 18
        Me.glDownloadList.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lvCompleted
        '
        Me.lvCompleted.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.lvCompleted.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader12, Me.ColumnHeader13, Me.ColumnHeader14, Me.ColumnHeader15, Me.ColumnHeader16, Me.ColumnHeader17, Me.ColumnHeader18, Me.ColumnHeader19, Me.ColumnHeader20, Me.ColumnHeader21, Me.ColumnHeader22})
        Me.lvCompleted.FullRowSelect = True
        Me.lvCompleted.HideSelection = False
        Me.lvCompleted.Location = New System.Drawing.Point(8, 279)
        Me.lvCompleted.Name = "lvCompleted"
        Me.lvCompleted.Size = New System.Drawing.Size(856, 152)
        Me.lvCompleted.TabIndex = 71
        Me.lvCompleted.UseCompatibleStateImageBehavior = False
        Me.lvCompleted.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Text = "ObjectID"
        Me.ColumnHeader12.Width = 54
        '
        'ColumnHeader13
        '
        Me.ColumnHeader13.Text = "Learning Object Name"
        Me.ColumnHeader13.Width = 276
        '
        'ColumnHeader14
        '
        Me.ColumnHeader14.Text = "Source"
        Me.ColumnHeader14.Width = 140
        '
        'ColumnHeader15
        '
        Me.ColumnHeader15.Text = "Destination"
        Me.ColumnHeader15.Width = 118
        '
        'ColumnHeader16
        '
        Me.ColumnHeader16.Text = "File Size"
        Me.ColumnHeader16.Width = 55
        '
        'ColumnHeader17
        '
        Me.ColumnHeader17.Text = "Status"
        Me.ColumnHeader17.Width = 96
        '
        'ColumnHeader18
        '
        Me.ColumnHeader18.Text = "Download Attempts"
        Me.ColumnHeader18.Width = 105
        '
        'ColumnHeader19
        '
        Me.ColumnHeader19.Text = "VersionId"
        Me.ColumnHeader19.Width = 0
        '
        'ColumnHeader20
        '
        Me.ColumnHeader20.Text = "Location"
        Me.ColumnHeader20.Width = 0
        '
        'ColumnHeader21
        '
        Me.ColumnHeader21.Text = "Version Date"
        Me.ColumnHeader21.Width = 0
        '
        'ColumnHeader22
        '
        Me.ColumnHeader22.Text = "DestinationId"
        Me.ColumnHeader22.Width = 0
        '
        'lvDownloads
        '
        Me.lvDownloads.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.lvDownloads.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader9, Me.ColumnHeader8, Me.ColumnHeader5, Me.ColumnHeader11, Me.ColumnHeader6, Me.ColumnHeader4, Me.ColumnHeader7, Me.ColumnHeader10})
        Me.lvDownloads.FullRowSelect = True
        Me.lvDownloads.HideSelection = False
        Me.lvDownloads.Location = New System.Drawing.Point(8, 71)
        Me.lvDownloads.Name = "lvDownloads"
        Me.lvDownloads.Size = New System.Drawing.Size(856, 160)
        Me.lvDownloads.TabIndex = 70
        Me.lvDownloads.UseCompatibleStateImageBehavior = False
        Me.lvDownloads.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "ObjectID"
        Me.ColumnHeader1.Width = 54
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Learning Object Name"
        Me.ColumnHeader2.Width = 276
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Source"
        Me.ColumnHeader3.Width = 140
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Text = "Destination"
        Me.ColumnHeader9.Width = 118
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "File Size"
        Me.ColumnHeader8.Width = 55
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Status"
        Me.ColumnHeader5.Width = 96
        '
        'ColumnHeader11
        '
        Me.ColumnHeader11.Text = "Download Attempts"
        Me.ColumnHeader11.Width = 105
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "VersionId"
        Me.ColumnHeader6.Width = 0
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Location"
        Me.ColumnHeader4.Width = 0
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "Version Date"
        Me.ColumnHeader7.Width = 0
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Text = "DestinationId"
        Me.ColumnHeader10.Width = 0
        '
        'TableDownloads
        '
        Me.TableDownloads.AllowDrop = True
        Me.TableDownloads.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right
        Me.TableDownloads.FullRowSelect = True
        Me.TableDownloads.HeaderFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TableDownloads.Location = New System.Drawing.Point(16, 48)
        Me.TableDownloads.MultiSelect = True
        Me.TableDownloads.Name = "TableDownloads"
        Me.TableDownloads.NoItemsText = "There are no items queued to upload"
        Me.TableDownloads.Size = New System.Drawing.Size(848, 160)
        Me.TableDownloads.TabIndex = 8
        Me.TableDownloads.TableModel = Me.TableDownloadModel
        Me.TableDownloads.Text = "Table1"
        Me.TableDownloads.Visible = False
        '
        'TableDownloadModel
        '
        Me.TableDownloadModel.RowHeight = 22
        '
        'Panel1
        '
        Me.Panel1.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.Panel1.Controls.Add(Me.txtRetry)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.txtTimeOut)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Location = New System.Drawing.Point(512, 16)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(256, 24)
        Me.Panel1.TabIndex = 7
        Me.Panel1.Visible = False
        '
        'txtRetry
        '
        Me.txtRetry.Location = New System.Drawing.Point(192, 0)
        Me.txtRetry.Name = "txtRetry"
        Me.txtRetry.Size = New System.Drawing.Size(32, 20)
        Me.txtRetry.TabIndex = 74
        Me.txtRetry.Text = "5"
        Me.txtRetry.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(144, 2)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 16)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "Retries"
        '
        'txtTimeOut
        '
        Me.txtTimeOut.Location = New System.Drawing.Point(64, 0)
        Me.txtTimeOut.Name = "txtTimeOut"
        Me.txtTimeOut.Size = New System.Drawing.Size(40, 20)
        Me.txtTimeOut.TabIndex = 73
        Me.txtTimeOut.Text = "30"
        Me.txtTimeOut.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(0, 2)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(72, 16)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Time Out (s)"
        '
        'btnDownload
        '
        Me.btnDownload.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnDownload.ImageIndex = 0
        Me.btnDownload.ImageList = Me.statusIconList
        Me.btnDownload.Location = New System.Drawing.Point(464, 16)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnDownload.Size = New System.Drawing.Size(21, 21)
        Me.btnDownload.TabIndex = 6
        '
        'llblMoreDetails
        '
        Me.llblMoreDetails.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.llblMoreDetails.Location = New System.Drawing.Point(784, 16)
        Me.llblMoreDetails.Name = "llblMoreDetails"
        Me.llblMoreDetails.Size = New System.Drawing.Size(72, 16)
        Me.llblMoreDetails.TabIndex = 72
        Me.llblMoreDetails.TabStop = True
        Me.llblMoreDetails.Text = "more details"
        '
        'prgDownload
        '
        Me.prgDownload.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.prgDownload.Location = New System.Drawing.Point(136, 16)
        Me.prgDownload.Name = "prgDownload"
        Me.prgDownload.Size = New System.Drawing.Size(312, 16)
        Me.prgDownload.TabIndex = 2
        '
        'lblDownloadStatus
        '
        Me.lblDownloadStatus.Location = New System.Drawing.Point(16, 20)
        Me.lblDownloadStatus.Name = "lblDownloadStatus"
        Me.lblDownloadStatus.Size = New System.Drawing.Size(120, 16)
        Me.lblDownloadStatus.TabIndex = 0
        Me.lblDownloadStatus.Text = "No Downloads"
        '
        'cmnuTvObjects
        '
        Me.cmnuTvObjects.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.miObjectDetails, Me.miObjectDownload})
        '
        'miObjectDetails
        '
        Me.miObjectDetails.Index = 0
        Me.miObjectDetails.Text = "Details"
        '
        'miObjectDownload
        '
        Me.miObjectDownload.Index = 1
        Me.miObjectDownload.Text = "Download"
        '
        'cmnuDownloadList
        '
        Me.cmnuDownloadList.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.miRetry, Me.miPause, Me.miResume, Me.miCancel})
        '
        'miRetry
        '
        Me.miRetry.Index = 0
        Me.miRetry.Text = "Retry"
        '
        'miPause
        '
        Me.miPause.Index = 1
        Me.miPause.Text = "Pause"
        '
        'miResume
        '
        Me.miResume.Index = 2
        Me.miResume.Text = "Resume"
        '
        'miCancel
        '
        Me.miCancel.Index = 3
        Me.miCancel.Text = "Cancel"
        Me.miCancel.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 200
        '
        'objectID
        '
        Me.objectID.Text = "LORAX ID"
        '
        'TextColumn1
        '
        Me.TextColumn1.Text = "Learning Object Title"
        '
        'Manager
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(904, 606)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.localProgressBar)
        Me.Controls.Add(Me.beltsFileProgress)
        Me.Controls.Add(Me.transferRateLabel)
        Me.Controls.Add(Me.localSourceProgress)
        Me.Controls.Add(Me.tbcManager)
        Me.Controls.Add(Me.ServerConfigGroup)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(800, 600)
        Me.Name = "Manager"
        Me.Text = "Learning Objects Manager"
        Me.tbcSource.ResumeLayout(False)
        Me.tabLocal.ResumeLayout(False)
        Me.tabLocal.PerformLayout()
        Me.tabBELTS.ResumeLayout(False)
        Me.tabBELTS.PerformLayout()
        Me.tabLORAX.ResumeLayout(False)
        Me.tabLORAX.PerformLayout()
        Me.ServerConfigGroup.ResumeLayout(False)
        Me.tbcManager.ResumeLayout(False)
        Me.tabOverview.ResumeLayout(False)
        Me.ggpbxLOManage.ResumeLayout(False)
        Me.tabSearch.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.tabDetails.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.tabDownloads.ResumeLayout(False)
        Me.gpbxDownload.ResumeLayout(False)
        CType(Me.TableDownloads, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
