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
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents destinationURLTextBox As System.Windows.Forms.TextBox
    Friend WithEvents resultTextBox As System.Windows.Forms.TextBox
    Friend WithEvents autoProxyAddressLabel As System.Windows.Forms.Label
    Friend WithEvents autoProxyAddressTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents destinationURLRadioBtn As System.Windows.Forms.RadioButton
    Friend WithEvents licenceRadioBtn As System.Windows.Forms.RadioButton
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProxyTest))
        Me.Button1 = New System.Windows.Forms.Button
        Me.destinationURLTextBox = New System.Windows.Forms.TextBox
        Me.resultTextBox = New System.Windows.Forms.TextBox
        Me.autoProxyAddressLabel = New System.Windows.Forms.Label
        Me.autoProxyAddressTextBox = New System.Windows.Forms.TextBox
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.licenceRadioBtn = New System.Windows.Forms.RadioButton
        Me.destinationURLRadioBtn = New System.Windows.Forms.RadioButton
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(352, 72)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 20)
        Me.Button1.TabIndex = 17
        Me.Button1.Text = "Test Proxy"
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
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 352)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(432, 16)
        Me.ProgressBar1.TabIndex = 12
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
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(168, 8)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 20)
        Me.Button2.TabIndex = 15
        Me.Button2.Text = "Quick Test"
        Me.Button2.Visible = False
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
        'RadioButton1
        '
        Me.RadioButton1.Location = New System.Drawing.Point(8, 72)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(200, 16)
        Me.RadioButton1.TabIndex = 16
        Me.RadioButton1.Text = "POST request to Exchange Server"
        '
        'ProxyTest
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(448, 372)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.destinationURLRadioBtn)
        Me.Controls.Add(Me.licenceRadioBtn)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.resultTextBox)
        Me.Controls.Add(Me.autoProxyAddressTextBox)
        Me.Controls.Add(Me.autoProxyAddressLabel)
        Me.Controls.Add(Me.destinationURLTextBox)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ProxyTest"
        Me.Text = "Proxy Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
