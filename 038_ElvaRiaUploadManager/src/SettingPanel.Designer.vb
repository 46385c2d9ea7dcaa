<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SettingPanel
    Inherits ContentPanel

    'Component overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SettingPanel))
        Me.lblSep02 = New ElvaRia.Upload.Manager.VerticalDivider()
        Me.pnlRestrictedSiteSettings = New ElvaRia.Upload.Manager.RestrictedSitePanel()
        Me.pnlUserLogin = New ElvaRia.Upload.Manager.UserLoginPanel()
        Me.lblSep01 = New ElvaRia.Upload.Manager.HorizontalDivider()
        Me.pnlLocalCacheSetting = New ElvaRia.Upload.Manager.LocalCacheSettingPanel()
        CType(Me.lblSep02, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblSep02
        '
        Me.lblSep02.BackgroundImage = CType(resources.GetObject("lblSep02.BackgroundImage"), System.Drawing.Image)
        Me.lblSep02.Location = New System.Drawing.Point(395, 86)
        Me.lblSep02.Name = "lblSep02"
        Me.lblSep02.Size = New System.Drawing.Size(2, 297)
        Me.lblSep02.TabIndex = 3
        Me.lblSep02.TabStop = False
        '
        'pnlRestrictedSiteSettings
        '
        Me.pnlRestrictedSiteSettings.BackColor = System.Drawing.Color.Transparent
        Me.pnlRestrictedSiteSettings.Location = New System.Drawing.Point(408, 20)
        Me.pnlRestrictedSiteSettings.Name = "pnlRestrictedSiteSettings"
        Me.pnlRestrictedSiteSettings.Services = Nothing
        Me.pnlRestrictedSiteSettings.Size = New System.Drawing.Size(380, 429)
        Me.pnlRestrictedSiteSettings.TabIndex = 1
        '
        'pnlUserLogin
        '
        Me.pnlUserLogin.BackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.pnlUserLogin.Location = New System.Drawing.Point(3, 215)
        Me.pnlUserLogin.Name = "pnlUserLogin"
        Me.pnlUserLogin.Services = Nothing
        Me.pnlUserLogin.Size = New System.Drawing.Size(370, 157)
        Me.pnlUserLogin.TabIndex = 0
        '
        'lblSep01
        '
        Me.lblSep01.BackgroundImage = CType(resources.GetObject("lblSep01.BackgroundImage"), System.Drawing.Image)
        Me.lblSep01.Location = New System.Drawing.Point(3, 5)
        Me.lblSep01.Name = "lblSep01"
        Me.lblSep01.Size = New System.Drawing.Size(785, 2)
        Me.lblSep01.TabIndex = 4
        Me.lblSep01.TabStop = False
        '
        'pnlLocalCacheSetting
        '
        Me.pnlLocalCacheSetting.BackColor = System.Drawing.Color.Transparent
        Me.pnlLocalCacheSetting.Location = New System.Drawing.Point(0, 20)
        Me.pnlLocalCacheSetting.Name = "pnlLocalCacheSetting"
        Me.pnlLocalCacheSetting.Services = Nothing
        Me.pnlLocalCacheSetting.Size = New System.Drawing.Size(380, 182)
        Me.pnlLocalCacheSetting.TabIndex = 5
        '
        'SettingPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlLocalCacheSetting)
        Me.Controls.Add(Me.lblSep01)
        Me.Controls.Add(Me.lblSep02)
        Me.Controls.Add(Me.pnlRestrictedSiteSettings)
        Me.Controls.Add(Me.pnlUserLogin)
        Me.Name = "SettingPanel"
        CType(Me.lblSep02, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents pnlUserLogin As UserLoginPanel
    Private WithEvents pnlRestrictedSiteSettings As RestrictedSitePanel
    Private WithEvents lblSep02 As VerticalDivider
    Private WithEvents lblSep01 As HorizontalDivider
    Private WithEvents pnlLocalCacheSetting As LocalCacheSettingPanel

End Class
