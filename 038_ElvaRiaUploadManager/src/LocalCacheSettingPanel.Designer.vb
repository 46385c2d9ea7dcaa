<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LocalCacheSettingPanel
    Inherits ContentPanelWithAccountInfo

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
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblServerAddress = New System.Windows.Forms.Label()
        Me.txtServerAddress = New System.Windows.Forms.TextBox()
        Me.chkDisableLocalCache = New System.Windows.Forms.CheckBox()
        Me.btnApply = New ElvaRia.Upload.Manager.GlassButton()
        Me.lblServerLocationDescription = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(5, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(172, 18)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Local cache settings"
        '
        'lblDescription
        '
        Me.lblDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDescription.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(5, 21)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(372, 42)
        Me.lblDescription.TabIndex = 1
        Me.lblDescription.Text = "By default your ElvaRia Library Server will keep a copy of your ElvaRia Onlin" & _
    "e video files after they are uploaded to ElvaRia Online."
        '
        'lblServerAddress
        '
        Me.lblServerAddress.AutoSize = True
        Me.lblServerAddress.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServerAddress.Location = New System.Drawing.Point(3, 82)
        Me.lblServerAddress.Name = "lblServerAddress"
        Me.lblServerAddress.Size = New System.Drawing.Size(137, 18)
        Me.lblServerAddress.TabIndex = 2
        Me.lblServerAddress.Text = "Server location:"
        '
        'txtServerAddress
        '
        Me.txtServerAddress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtServerAddress.Location = New System.Drawing.Point(3, 103)
        Me.txtServerAddress.Name = "txtServerAddress"
        Me.txtServerAddress.Size = New System.Drawing.Size(275, 20)
        Me.txtServerAddress.TabIndex = 3
        '
        'chkDisableLocalCache
        '
        Me.chkDisableLocalCache.AutoSize = True
        Me.chkDisableLocalCache.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisableLocalCache.Location = New System.Drawing.Point(8, 157)
        Me.chkDisableLocalCache.Name = "chkDisableLocalCache"
        Me.chkDisableLocalCache.Size = New System.Drawing.Size(135, 17)
        Me.chkDisableLocalCache.TabIndex = 5
        Me.chkDisableLocalCache.Text = "Disable local cache"
        Me.chkDisableLocalCache.UseVisualStyleBackColor = True
        '
        'btnApply
        '
        Me.btnApply.BackColor = System.Drawing.Color.Gainsboro
        Me.btnApply.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnApply.ForeColor = System.Drawing.Color.Orange
        Me.btnApply.GlowColor = System.Drawing.Color.White
        Me.btnApply.InnerBorderColor = System.Drawing.Color.LightGray
        Me.btnApply.Location = New System.Drawing.Point(284, 101)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.OuterBorderColor = System.Drawing.Color.Transparent
        Me.btnApply.Size = New System.Drawing.Size(93, 23)
        Me.btnApply.TabIndex = 4
        Me.btnApply.Text = "Apply"
        '
        'lblServerLocationDescription
        '
        Me.lblServerLocationDescription.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServerLocationDescription.Location = New System.Drawing.Point(5, 126)
        Me.lblServerLocationDescription.Name = "lblServerLocationDescription"
        Me.lblServerLocationDescription.Size = New System.Drawing.Size(372, 28)
        Me.lblServerLocationDescription.TabIndex = 6
        Me.lblServerLocationDescription.Text = "In the instance of multiple servers you may designate which server to cache to."
        '
        'LocalCacheSettingPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkDisableLocalCache)
        Me.Controls.Add(Me.lblServerLocationDescription)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.txtServerAddress)
        Me.Controls.Add(Me.lblServerAddress)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblTitle)
        Me.Name = "LocalCacheSettingPanel"
        Me.Size = New System.Drawing.Size(380, 182)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Private WithEvents lblDescription As System.Windows.Forms.Label
    Private WithEvents lblServerAddress As System.Windows.Forms.Label
    Private WithEvents chkDisableLocalCache As System.Windows.Forms.CheckBox
    Private WithEvents txtServerAddress As System.Windows.Forms.TextBox
    Private WithEvents btnApply As GlassButton
    Private WithEvents lblServerLocationDescription As System.Windows.Forms.Label

End Class
