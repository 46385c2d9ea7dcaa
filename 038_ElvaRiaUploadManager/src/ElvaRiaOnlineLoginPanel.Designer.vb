<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ElvaRiaOnlineLoginPanel
    Inherits ContentPanelWithAccountInfo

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
        Me.lblLoginDescription = New System.Windows.Forms.Label()
        Me.lblTotalVideosSync = New System.Windows.Forms.Label()
        Me.lblTotoalVideosSyncTitle = New System.Windows.Forms.Label()
        Me.lblTotalVideos = New System.Windows.Forms.Label()
        Me.lblTotalVideosTitle = New System.Windows.Forms.Label()
        Me.btnLogin = New ElvaRia.Upload.Manager.ImageButton()
        Me.lblTotalVideosSyncQueued = New System.Windows.Forms.Label()
        Me.lblTotoalVideosSyncQueuedTitle = New System.Windows.Forms.Label()
        Me.lnkQueuedNotCompatible = New System.Windows.Forms.LinkLabel()
        CType(Me.btnLogin, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblLoginDescription
        '
        Me.lblLoginDescription.AutoSize = True
        Me.lblLoginDescription.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoginDescription.Location = New System.Drawing.Point(589, 41)
        Me.lblLoginDescription.Name = "lblLoginDescription"
        Me.lblLoginDescription.Size = New System.Drawing.Size(178, 13)
        Me.lblLoginDescription.TabIndex = 7
        Me.lblLoginDescription.Text = "(Connect to ElvaRia Online)"
        '
        'lblTotalVideosSync
        '
        Me.lblTotalVideosSync.AutoSize = True
        Me.lblTotalVideosSync.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotalVideosSync.Location = New System.Drawing.Point(190, 22)
        Me.lblTotalVideosSync.Name = "lblTotalVideosSync"
        Me.lblTotalVideosSync.Size = New System.Drawing.Size(36, 13)
        Me.lblTotalVideosSync.TabIndex = 6
        Me.lblTotalVideosSync.Text = "(n/a)"
        '
        'lblTotoalVideosSyncTitle
        '
        Me.lblTotoalVideosSyncTitle.AutoSize = True
        Me.lblTotoalVideosSyncTitle.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotoalVideosSyncTitle.Location = New System.Drawing.Point(3, 22)
        Me.lblTotoalVideosSyncTitle.Name = "lblTotoalVideosSyncTitle"
        Me.lblTotoalVideosSyncTitle.Size = New System.Drawing.Size(159, 13)
        Me.lblTotoalVideosSyncTitle.TabIndex = 5
        Me.lblTotoalVideosSyncTitle.Text = "Total videos uploaded: "
        '
        'lblTotalVideos
        '
        Me.lblTotalVideos.AutoSize = True
        Me.lblTotalVideos.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotalVideos.Location = New System.Drawing.Point(190, 2)
        Me.lblTotalVideos.Name = "lblTotalVideos"
        Me.lblTotalVideos.Size = New System.Drawing.Size(36, 13)
        Me.lblTotalVideos.TabIndex = 4
        Me.lblTotalVideos.Text = "(n/a)"
        '
        'lblTotalVideosTitle
        '
        Me.lblTotalVideosTitle.AutoSize = True
        Me.lblTotalVideosTitle.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotalVideosTitle.Location = New System.Drawing.Point(3, 2)
        Me.lblTotalVideosTitle.Name = "lblTotalVideosTitle"
        Me.lblTotalVideosTitle.Size = New System.Drawing.Size(159, 13)
        Me.lblTotalVideosTitle.TabIndex = 3
        Me.lblTotalVideosTitle.Text = "Total videos in library: "
        '
        'btnLogin
        '
        Me.btnLogin.AvailableStates = CType(((ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Normal Or ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Activated) _
            Or ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.MouseHover), ElvaRia.Upload.Manager.ImageButton.ImageButtonStates)
        Me.btnLogin.CurrentState = ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Normal
        Me.btnLogin.KeepActivatedState = True
        Me.btnLogin.Location = New System.Drawing.Point(568, 0)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(220, 38)
        Me.btnLogin.TabIndex = 2
        Me.btnLogin.TabStop = False
        '
        'lblTotalVideosSyncQueued
        '
        Me.lblTotalVideosSyncQueued.AutoSize = True
        Me.lblTotalVideosSyncQueued.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotalVideosSyncQueued.Location = New System.Drawing.Point(190, 41)
        Me.lblTotalVideosSyncQueued.Name = "lblTotalVideosSyncQueued"
        Me.lblTotalVideosSyncQueued.Size = New System.Drawing.Size(36, 13)
        Me.lblTotalVideosSyncQueued.TabIndex = 9
        Me.lblTotalVideosSyncQueued.Text = "(n/a)"
        '
        'lblTotoalVideosSyncQueuedTitle
        '
        Me.lblTotoalVideosSyncQueuedTitle.AutoSize = True
        Me.lblTotoalVideosSyncQueuedTitle.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotoalVideosSyncQueuedTitle.Location = New System.Drawing.Point(3, 41)
        Me.lblTotoalVideosSyncQueuedTitle.Name = "lblTotoalVideosSyncQueuedTitle"
        Me.lblTotoalVideosSyncQueuedTitle.Size = New System.Drawing.Size(181, 13)
        Me.lblTotoalVideosSyncQueuedTitle.TabIndex = 8
        Me.lblTotoalVideosSyncQueuedTitle.Text = "Videos queued for upload: "
        '
        'lnkQueuedNotCompatible
        '
        Me.lnkQueuedNotCompatible.AutoSize = True
        Me.lnkQueuedNotCompatible.Location = New System.Drawing.Point(232, 41)
        Me.lnkQueuedNotCompatible.Name = "lnkQueuedNotCompatible"
        Me.lnkQueuedNotCompatible.Size = New System.Drawing.Size(177, 13)
        Me.lnkQueuedNotCompatible.TabIndex = 10
        Me.lnkQueuedNotCompatible.TabStop = True
        Me.lnkQueuedNotCompatible.Text = "(N videos not compatible for upload)"
        '
        'ElvaRiaOnlineLoginPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lnkQueuedNotCompatible)
        Me.Controls.Add(Me.lblTotalVideosSyncQueued)
        Me.Controls.Add(Me.lblTotoalVideosSyncQueuedTitle)
        Me.Controls.Add(Me.lblLoginDescription)
        Me.Controls.Add(Me.lblTotalVideosSync)
        Me.Controls.Add(Me.lblTotoalVideosSyncTitle)
        Me.Controls.Add(Me.lblTotalVideos)
        Me.Controls.Add(Me.lblTotalVideosTitle)
        Me.Controls.Add(Me.btnLogin)
        Me.Name = "ElvaRiaOnlineLoginPanel"
        Me.Size = New System.Drawing.Size(791, 57)
        CType(Me.btnLogin, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnLogin As ElvaRia.Upload.Manager.ImageButton
    Private WithEvents lblTotalVideosTitle As System.Windows.Forms.Label
    Private WithEvents lblTotalVideos As System.Windows.Forms.Label
    Private WithEvents lblTotoalVideosSyncTitle As System.Windows.Forms.Label
    Private WithEvents lblTotalVideosSync As System.Windows.Forms.Label
    Private WithEvents lblLoginDescription As System.Windows.Forms.Label
    Private WithEvents lblTotalVideosSyncQueued As System.Windows.Forms.Label
    Private WithEvents lblTotoalVideosSyncQueuedTitle As System.Windows.Forms.Label
    Private WithEvents lnkQueuedNotCompatible As System.Windows.Forms.LinkLabel
End Class
