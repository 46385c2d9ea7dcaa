Partial Class frmExtractAll
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If

            StopThreadProcess()

            If Not cntCtrl Is Nothing Then cntCtrl.Dispose()

            UnregisterControllers()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents tvVideoList As System.Windows.Forms.TreeView
    Private WithEvents lblDescriptin As System.Windows.Forms.Label
    Private WithEvents lblTitle As ElvaRia.CvControls.GradientLabel
    Private WithEvents lblDesPath As System.Windows.Forms.Label
    Private WithEvents txtDesPath As System.Windows.Forms.TextBox
    Private WithEvents btnBrowseDesPath As System.Windows.Forms.Button
    Private WithEvents btnStart As System.Windows.Forms.Button
    Private WithEvents pgbProcess As System.Windows.Forms.ProgressBar
    Private WithEvents lblMessage As System.Windows.Forms.Label
    Private WithEvents imgTreeView As System.Windows.Forms.ImageList
    Private WithEvents fbdDesPath As System.Windows.Forms.FolderBrowserDialog
    Private WithEvents btnOptions As System.Windows.Forms.Button
    Private WithEvents btnStop As System.Windows.Forms.Button
    Private WithEvents btnClose As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExtractAll))
        Me.tvVideoList = New System.Windows.Forms.TreeView()
        Me.imgTreeView = New System.Windows.Forms.ImageList(Me.components)
        Me.lblDescriptin = New System.Windows.Forms.Label()
        Me.lblTitle = New ElvaRia.CvControls.GradientLabel()
        Me.lblDesPath = New System.Windows.Forms.Label()
        Me.txtDesPath = New System.Windows.Forms.TextBox()
        Me.btnBrowseDesPath = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.pgbProcess = New System.Windows.Forms.ProgressBar()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.fbdDesPath = New System.Windows.Forms.FolderBrowserDialog()
        Me.btnOptions = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'tvVideoList
        '
        Me.tvVideoList.CheckBoxes = True
        Me.tvVideoList.ImageIndex = 0
        Me.tvVideoList.ImageList = Me.imgTreeView
        Me.tvVideoList.Location = New System.Drawing.Point(16, 64)
        Me.tvVideoList.Name = "tvVideoList"
        Me.tvVideoList.SelectedImageIndex = 0
        Me.tvVideoList.ShowRootLines = False
        Me.tvVideoList.Size = New System.Drawing.Size(576, 472)
        Me.tvVideoList.TabIndex = 2
        '
        'imgTreeView
        '
        Me.imgTreeView.ImageStream = CType(resources.GetObject("imgTreeView.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgTreeView.TransparentColor = System.Drawing.Color.Transparent
        Me.imgTreeView.Images.SetKeyName(0, "")
        Me.imgTreeView.Images.SetKeyName(1, "")
        Me.imgTreeView.Images.SetKeyName(2, "")
        Me.imgTreeView.Images.SetKeyName(3, "")
        Me.imgTreeView.Images.SetKeyName(4, "")
        Me.imgTreeView.Images.SetKeyName(5, "")
        Me.imgTreeView.Images.SetKeyName(6, "")
        '
        'lblDescriptin
        '
        Me.lblDescriptin.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblDescriptin.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblDescriptin.Location = New System.Drawing.Point(16, 16)
        Me.lblDescriptin.Name = "lblDescriptin"
        Me.lblDescriptin.Size = New System.Drawing.Size(576, 24)
        Me.lblDescriptin.TabIndex = 0
        '
        'lblTitle
        '
        Me.lblTitle.BeginColor = System.Drawing.Color.DodgerBlue
        Me.lblTitle.CornerRadius = 0
        Me.lblTitle.EndColor = System.Drawing.Color.DarkBlue
        Me.lblTitle.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.lblTitle.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.lblTitle.Location = New System.Drawing.Point(16, 40)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(576, 24)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDesPath
        '
        Me.lblDesPath.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblDesPath.Location = New System.Drawing.Point(16, 596)
        Me.lblDesPath.Name = "lblDesPath"
        Me.lblDesPath.Size = New System.Drawing.Size(80, 20)
        Me.lblDesPath.TabIndex = 5
        Me.lblDesPath.Text = "Target Location:"
        Me.lblDesPath.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtDesPath
        '
        Me.txtDesPath.Location = New System.Drawing.Point(104, 592)
        Me.txtDesPath.Name = "txtDesPath"
        Me.txtDesPath.Size = New System.Drawing.Size(460, 20)
        Me.txtDesPath.TabIndex = 6
        Me.txtDesPath.Text = "C:\Documents\"
        '
        'btnBrowseDesPath
        '
        Me.btnBrowseDesPath.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnBrowseDesPath.Location = New System.Drawing.Point(568, 592)
        Me.btnBrowseDesPath.Name = "btnBrowseDesPath"
        Me.btnBrowseDesPath.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseDesPath.TabIndex = 7
        Me.btnBrowseDesPath.Text = "..."
        '
        'btnClose
        '
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnClose.Location = New System.Drawing.Point(520, 624)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 10
        Me.btnClose.Text = "Close"
        '
        'btnStart
        '
        Me.btnStart.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnStart.Location = New System.Drawing.Point(344, 624)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(75, 23)
        Me.btnStart.TabIndex = 9
        Me.btnStart.Text = "Extract"
        '
        'pgbProcess
        '
        Me.pgbProcess.Location = New System.Drawing.Point(16, 544)
        Me.pgbProcess.Name = "pgbProcess"
        Me.pgbProcess.Size = New System.Drawing.Size(576, 23)
        Me.pgbProcess.TabIndex = 3
        '
        'lblMessage
        '
        Me.lblMessage.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblMessage.Location = New System.Drawing.Point(16, 568)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(576, 23)
        Me.lblMessage.TabIndex = 4
        '
        'btnOptions
        '
        Me.btnOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOptions.Location = New System.Drawing.Point(16, 624)
        Me.btnOptions.Name = "btnOptions"
        Me.btnOptions.Size = New System.Drawing.Size(75, 23)
        Me.btnOptions.TabIndex = 11
        Me.btnOptions.Text = "Options..."
        '
        'btnStop
        '
        Me.btnStop.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnStop.Location = New System.Drawing.Point(432, 624)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 12
        Me.btnStop.Text = "Stop"
        '
        'frmExtractAll
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(606, 652)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnOptions)
        Me.Controls.Add(Me.txtDesPath)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.pgbProcess)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnBrowseDesPath)
        Me.Controls.Add(Me.lblDesPath)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblDescriptin)
        Me.Controls.Add(Me.tvVideoList)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmExtractAll"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ElvaRia Library Record Extraction Facility"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
