Namespace Utility
Partial Class ProxySettingForm
  Inherits System.Windows.Forms.Form

  Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
    If (disposing) Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  Private components As System.ComponentModel.IContainer

  Private WithEvents btnCancel As Button
  Private WithEvents btnOk As Button
  Private WithEvents loggingGroupBox As GroupBox
  Private WithEvents btnApply As Button
  Private WithEvents Label1 As Label
  Private WithEvents Label2 As Label
  Private WithEvents gbConnection As GroupBox
  Private WithEvents proxyAddressTextBox As System.Windows.Forms.TextBox
  Private WithEvents proxyServerCheckBox As System.Windows.Forms.CheckBox
  Private WithEvents proxyPortTextBox As System.Windows.Forms.TextBox
  Private WithEvents Label3 As Label
  Private WithEvents Label4 As Label
  Private WithEvents proxyUserNameTextBox As TextBox
  Private WithEvents proxyPasswordTextBox As TextBox
  Private WithEvents proxyAuthenticationCheckBox As CheckBox
  Private WithEvents btnTestConnection As Button
  Friend WithEvents manualProxySettingsRadioBtn As System.Windows.Forms.RadioButton
  Friend WithEvents AutomaticScriptConfigurationLabel As System.Windows.Forms.Label
  Friend WithEvents autoProxyTxtBox As System.Windows.Forms.TextBox
  Friend WithEvents automaticScriptConfigurationRadioBtn As System.Windows.Forms.RadioButton

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProxySettingForm))
    Me.btnApply = New System.Windows.Forms.Button
    Me.btnCancel = New System.Windows.Forms.Button
    Me.btnOk = New System.Windows.Forms.Button
    Me.loggingGroupBox = New System.Windows.Forms.GroupBox
    Me.gbConnection = New System.Windows.Forms.GroupBox
    Me.AutomaticScriptConfigurationLabel = New System.Windows.Forms.Label
    Me.autoProxyTxtBox = New System.Windows.Forms.TextBox
    Me.automaticScriptConfigurationRadioBtn = New System.Windows.Forms.RadioButton
    Me.manualProxySettingsRadioBtn = New System.Windows.Forms.RadioButton
    Me.proxyPasswordTextBox = New System.Windows.Forms.TextBox
    Me.proxyUserNameTextBox = New System.Windows.Forms.TextBox
    Me.Label4 = New System.Windows.Forms.Label
    Me.Label3 = New System.Windows.Forms.Label
    Me.proxyAuthenticationCheckBox = New System.Windows.Forms.CheckBox
    Me.btnTestConnection = New System.Windows.Forms.Button
    Me.proxyPortTextBox = New System.Windows.Forms.TextBox
    Me.Label2 = New System.Windows.Forms.Label
    Me.proxyAddressTextBox = New System.Windows.Forms.TextBox
    Me.Label1 = New System.Windows.Forms.Label
    Me.proxyServerCheckBox = New System.Windows.Forms.CheckBox
    Me.gbConnection.SuspendLayout()
    Me.SuspendLayout()
    '
    'btnApply
    '
    Me.btnApply.Enabled = False
    Me.btnApply.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.btnApply.Location = New System.Drawing.Point(260, 264)
    Me.btnApply.Name = "btnApply"
    Me.btnApply.Size = New System.Drawing.Size(72, 24)
    Me.btnApply.TabIndex = 19
    Me.btnApply.Text = "Apply"
    '
    'btnCancel
    '
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.btnCancel.Location = New System.Drawing.Point(182, 264)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(72, 24)
    Me.btnCancel.TabIndex = 18
    Me.btnCancel.Text = "Cancel"
    '
    'btnOk
    '
    Me.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.btnOk.Location = New System.Drawing.Point(104, 264)
    Me.btnOk.Name = "btnOk"
    Me.btnOk.Size = New System.Drawing.Size(72, 24)
    Me.btnOk.TabIndex = 17
    Me.btnOk.Text = "OK"
    '
    'loggingGroupBox
    '
    Me.loggingGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.loggingGroupBox.Location = New System.Drawing.Point(16, 360)
    Me.loggingGroupBox.Name = "loggingGroupBox"
    Me.loggingGroupBox.Size = New System.Drawing.Size(320, 88)
    Me.loggingGroupBox.TabIndex = 5
    Me.loggingGroupBox.TabStop = False
    Me.loggingGroupBox.Text = "Server Logging"
    Me.loggingGroupBox.Visible = False
    '
    'gbConnection
    '
    Me.gbConnection.Controls.Add(Me.AutomaticScriptConfigurationLabel)
    Me.gbConnection.Controls.Add(Me.autoProxyTxtBox)
    Me.gbConnection.Controls.Add(Me.automaticScriptConfigurationRadioBtn)
    Me.gbConnection.Controls.Add(Me.manualProxySettingsRadioBtn)
    Me.gbConnection.Controls.Add(Me.proxyPasswordTextBox)
    Me.gbConnection.Controls.Add(Me.proxyUserNameTextBox)
    Me.gbConnection.Controls.Add(Me.Label4)
    Me.gbConnection.Controls.Add(Me.Label3)
    Me.gbConnection.Controls.Add(Me.proxyAuthenticationCheckBox)
    Me.gbConnection.Controls.Add(Me.btnTestConnection)
    Me.gbConnection.Controls.Add(Me.proxyPortTextBox)
    Me.gbConnection.Controls.Add(Me.Label2)
    Me.gbConnection.Controls.Add(Me.proxyAddressTextBox)
    Me.gbConnection.Controls.Add(Me.Label1)
    Me.gbConnection.Controls.Add(Me.proxyServerCheckBox)
    Me.gbConnection.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.gbConnection.Location = New System.Drawing.Point(13, 8)
    Me.gbConnection.Name = "gbConnection"
    Me.gbConnection.Size = New System.Drawing.Size(320, 248)
    Me.gbConnection.TabIndex = 9
    Me.gbConnection.TabStop = False
    Me.gbConnection.Text = "Internet Connection Configuration"
    '
    'AutomaticScriptConfigurationLabel
    '
    Me.AutomaticScriptConfigurationLabel.Location = New System.Drawing.Point(32, 128)
    Me.AutomaticScriptConfigurationLabel.Name = "AutomaticScriptConfigurationLabel"
    Me.AutomaticScriptConfigurationLabel.Size = New System.Drawing.Size(48, 16)
    Me.AutomaticScriptConfigurationLabel.TabIndex = 24
    Me.AutomaticScriptConfigurationLabel.Text = "Address:"
    '
    'autoProxyTxtBox
    '
    Me.autoProxyTxtBox.Location = New System.Drawing.Point(88, 128)
    Me.autoProxyTxtBox.Name = "autoProxyTxtBox"
    Me.autoProxyTxtBox.Size = New System.Drawing.Size(216, 20)
    Me.autoProxyTxtBox.TabIndex = 23
    '
    'automaticScriptConfigurationRadioBtn
    '
    Me.automaticScriptConfigurationRadioBtn.Location = New System.Drawing.Point(24, 96)
    Me.automaticScriptConfigurationRadioBtn.Name = "automaticScriptConfigurationRadioBtn"
    Me.automaticScriptConfigurationRadioBtn.Size = New System.Drawing.Size(184, 24)
    Me.automaticScriptConfigurationRadioBtn.TabIndex = 22
    Me.automaticScriptConfigurationRadioBtn.Text = "Automatic script configuration"
    '
    'manualProxySettingsRadioBtn
    '
    Me.manualProxySettingsRadioBtn.Location = New System.Drawing.Point(24, 48)
    Me.manualProxySettingsRadioBtn.Name = "manualProxySettingsRadioBtn"
    Me.manualProxySettingsRadioBtn.Size = New System.Drawing.Size(168, 18)
    Me.manualProxySettingsRadioBtn.TabIndex = 21
    Me.manualProxySettingsRadioBtn.Text = "Manual Proxy configuration"
    '
    'proxyPasswordTextBox
    '
    Me.proxyPasswordTextBox.Enabled = False
    Me.proxyPasswordTextBox.Location = New System.Drawing.Point(96, 208)
    Me.proxyPasswordTextBox.Name = "proxyPasswordTextBox"
    Me.proxyPasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.proxyPasswordTextBox.Size = New System.Drawing.Size(120, 20)
    Me.proxyPasswordTextBox.TabIndex = 15
    '
    'proxyUserNameTextBox
    '
    Me.proxyUserNameTextBox.Enabled = False
    Me.proxyUserNameTextBox.Location = New System.Drawing.Point(96, 184)
    Me.proxyUserNameTextBox.Name = "proxyUserNameTextBox"
    Me.proxyUserNameTextBox.Size = New System.Drawing.Size(120, 20)
    Me.proxyUserNameTextBox.TabIndex = 14
    '
    'Label4
    '
    Me.Label4.Location = New System.Drawing.Point(32, 208)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(64, 16)
    Me.Label4.TabIndex = 11
    Me.Label4.Text = "Password:"
    '
    'Label3
    '
    Me.Label3.Location = New System.Drawing.Point(32, 184)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(64, 16)
    Me.Label3.TabIndex = 10
    Me.Label3.Text = "Username:"
    '
    'proxyAuthenticationCheckBox
    '
    Me.proxyAuthenticationCheckBox.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.proxyAuthenticationCheckBox.Location = New System.Drawing.Point(16, 160)
    Me.proxyAuthenticationCheckBox.Name = "proxyAuthenticationCheckBox"
    Me.proxyAuthenticationCheckBox.Size = New System.Drawing.Size(192, 16)
    Me.proxyAuthenticationCheckBox.TabIndex = 13
    Me.proxyAuthenticationCheckBox.Text = "Requires User Authentication"
    '
    'btnTestConnection
    '
    Me.btnTestConnection.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.btnTestConnection.Location = New System.Drawing.Point(232, 184)
    Me.btnTestConnection.Name = "btnTestConnection"
    Me.btnTestConnection.Size = New System.Drawing.Size(72, 48)
    Me.btnTestConnection.TabIndex = 16
    Me.btnTestConnection.Text = "Test Proxy Connection"
    '
    'proxyPortTextBox
    '
    Me.proxyPortTextBox.Enabled = False
    Me.proxyPortTextBox.Location = New System.Drawing.Point(248, 72)
    Me.proxyPortTextBox.Name = "proxyPortTextBox"
    Me.proxyPortTextBox.Size = New System.Drawing.Size(56, 20)
    Me.proxyPortTextBox.TabIndex = 12
    Me.proxyPortTextBox.Text = "0"
    '
    'Label2
    '
    Me.Label2.Location = New System.Drawing.Point(216, 72)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(40, 20)
    Me.Label2.TabIndex = 3
    Me.Label2.Text = "Port:"
    Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'proxyAddressTextBox
    '
    Me.proxyAddressTextBox.Enabled = False
    Me.proxyAddressTextBox.Location = New System.Drawing.Point(84, 72)
    Me.proxyAddressTextBox.Name = "proxyAddressTextBox"
    Me.proxyAddressTextBox.Size = New System.Drawing.Size(116, 20)
    Me.proxyAddressTextBox.TabIndex = 11
    '
    'Label1
    '
    Me.Label1.Location = New System.Drawing.Point(32, 72)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(56, 20)
    Me.Label1.TabIndex = 1
    Me.Label1.Text = "Address:"
    Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'proxyServerCheckBox
    '
    Me.proxyServerCheckBox.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.proxyServerCheckBox.Location = New System.Drawing.Point(16, 24)
    Me.proxyServerCheckBox.Name = "proxyServerCheckBox"
    Me.proxyServerCheckBox.Size = New System.Drawing.Size(288, 16)
    Me.proxyServerCheckBox.TabIndex = 10
    Me.proxyServerCheckBox.Text = "Access the internet using an HTTP proxy server "
    '
    'ProxySettingForm
    '
    Me.AcceptButton = Me.btnOk
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.CancelButton = Me.btnCancel
    Me.ClientSize = New System.Drawing.Size(346, 294)
    Me.Controls.Add(Me.btnOk)
    Me.Controls.Add(Me.btnCancel)
    Me.Controls.Add(Me.btnApply)
    Me.Controls.Add(Me.gbConnection)
    Me.Controls.Add(Me.loggingGroupBox)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MaximizeBox = False
    Me.Name = "ProxySettingForm"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "ElvaRia 24-7 Proxy Settings"
    Me.gbConnection.ResumeLayout(False)
    Me.gbConnection.PerformLayout()
    Me.ResumeLayout(False)

  End Sub

End Class
End Namespace
