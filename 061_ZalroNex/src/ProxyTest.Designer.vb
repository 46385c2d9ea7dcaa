Partial Class ProxyTest
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents testProxyButton As System.Windows.Forms.Button
    Friend WithEvents destinationURLTextBox As System.Windows.Forms.TextBox
    Friend WithEvents resultTextBox As System.Windows.Forms.TextBox
    Friend WithEvents autoProxyAddressLabel As System.Windows.Forms.Label
    Friend WithEvents autoProxyAddressTextBox As System.Windows.Forms.TextBox
    Friend WithEvents testProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents destinationURLRadioBtn As System.Windows.Forms.RadioButton
    Friend WithEvents licenceRadioBtn As System.Windows.Forms.RadioButton
    Friend WithEvents quickTestButton As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents exchangePostRadioBtn As System.Windows.Forms.RadioButton
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProxyTest))
        Me.testProxyButton = New System.Windows.Forms.Button
        Me.destinationURLTextBox = New System.Windows.Forms.TextBox
        Me.resultTextBox = New System.Windows.Forms.TextBox
        Me.autoProxyAddressLabel = New System.Windows.Forms.Label
        Me.autoProxyAddressTextBox = New System.Windows.Forms.TextBox
        Me.testProgressBar = New System.Windows.Forms.ProgressBar
        Me.licenceRadioBtn = New System.Windows.Forms.RadioButton
        Me.destinationURLRadioBtn = New System.Windows.Forms.RadioButton
        Me.quickTestButton = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.exchangePostRadioBtn = New System.Windows.Forms.RadioButton
        Me.SuspendLayout()
        '
        'testProxyButton
        '
        Me.testProxyButton.Location = New System.Drawing.Point(352, 72)
        Me.testProxyButton.Name = "testProxyButton"
        Me.testProxyButton.Size = New System.Drawing.Size(75, 20)
        Me.testProxyButton.TabIndex = 17
        Me.testProxyButton.Text = "Test Proxy"
        '
        'destinationURLTextBox
        '
        Me.destinationURLTextBox.Location = New System.Drawing.Point(128, 38)
        Me.destinationURLTextBox.Name = "destinationURLTextBox"
        Me.destinationURLTextBox.Size = New System.Drawing.Size(304, 20)
        Me.destinationURLTextBox.TabIndex = 15
        Me.destinationURLTextBox.Text = "http://www.videolibrary.example/"
        '
        'resultTextBox
        '
        Me.resultTextBox.Location = New System.Drawing.Point(8, 120)
        Me.resultTextBox.Multiline = True
        Me.resultTextBox.Name = "resultTextBox"
        Me.resultTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.resultTextBox.Size = New System.Drawing.Size(432, 224)
        Me.resultTextBox.TabIndex = 18
        '
        'autoProxyAddressLabel
        '
        Me.autoProxyAddressLabel.Location = New System.Drawing.Point(376, 8)
        Me.autoProxyAddressLabel.Name = "autoProxyAddressLabel"
        Me.autoProxyAddressLabel.Size = New System.Drawing.Size(16, 16)
        Me.autoProxyAddressLabel.TabIndex = 9
        Me.autoProxyAddressLabel.Text = "Auto Proxy Address"
        Me.autoProxyAddressLabel.Visible = False
        '
        'autoProxyAddressTextBox
        '
        Me.autoProxyAddressTextBox.Location = New System.Drawing.Point(400, 8)
        Me.autoProxyAddressTextBox.Name = "autoProxyAddressTextBox"
        Me.autoProxyAddressTextBox.Size = New System.Drawing.Size(8, 20)
        Me.autoProxyAddressTextBox.TabIndex = 10
        Me.autoProxyAddressTextBox.Visible = False
        '
        'testProgressBar
        '
        Me.testProgressBar.Location = New System.Drawing.Point(8, 352)
        Me.testProgressBar.Name = "testProgressBar"
        Me.testProgressBar.Size = New System.Drawing.Size(432, 16)
        Me.testProgressBar.TabIndex = 12
        '
        'licenceRadioBtn
        '
        Me.licenceRadioBtn.Location = New System.Drawing.Point(8, 16)
        Me.licenceRadioBtn.Name = "licenceRadioBtn"
        Me.licenceRadioBtn.Size = New System.Drawing.Size(152, 16)
        Me.licenceRadioBtn.TabIndex = 13
        Me.licenceRadioBtn.Text = "Licence Renewal Server"
        '
        'destinationURLRadioBtn
        '
        Me.destinationURLRadioBtn.Checked = True
        Me.destinationURLRadioBtn.Location = New System.Drawing.Point(8, 40)
        Me.destinationURLRadioBtn.Name = "destinationURLRadioBtn"
        Me.destinationURLRadioBtn.Size = New System.Drawing.Size(112, 16)
        Me.destinationURLRadioBtn.TabIndex = 14
        Me.destinationURLRadioBtn.TabStop = True
        Me.destinationURLRadioBtn.Text = "Target URL"
        '
        'quickTestButton
        '
        Me.quickTestButton.Location = New System.Drawing.Point(168, 8)
        Me.quickTestButton.Name = "quickTestButton"
        Me.quickTestButton.Size = New System.Drawing.Size(75, 20)
        Me.quickTestButton.TabIndex = 15
        Me.quickTestButton.Text = "Quick Test"
        Me.quickTestButton.Visible = False
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(256, 8)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(75, 20)
        Me.Button3.TabIndex = 16
        Me.Button3.Text = "Quick Test"
        Me.Button3.Visible = False
        '
        'exchangePostRadioBtn
        '
        Me.exchangePostRadioBtn.Location = New System.Drawing.Point(8, 72)
        Me.exchangePostRadioBtn.Name = "exchangePostRadioBtn"
        Me.exchangePostRadioBtn.Size = New System.Drawing.Size(200, 16)
        Me.exchangePostRadioBtn.TabIndex = 16
        Me.exchangePostRadioBtn.Text = "POST request to Exchange Server"
        '
        'ProxyTest
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(448, 372)
        Me.Controls.Add(Me.exchangePostRadioBtn)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.quickTestButton)
        Me.Controls.Add(Me.destinationURLRadioBtn)
        Me.Controls.Add(Me.licenceRadioBtn)
        Me.Controls.Add(Me.testProgressBar)
        Me.Controls.Add(Me.resultTextBox)
        Me.Controls.Add(Me.autoProxyAddressTextBox)
        Me.Controls.Add(Me.autoProxyAddressLabel)
        Me.Controls.Add(Me.destinationURLTextBox)
        Me.Controls.Add(Me.testProxyButton)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ProxyTest"
        Me.Text = "Proxy Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
