<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TimeSelectionBox
    Inherits System.Windows.Forms.UserControl

    'UserControl 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改
    '請不要使用程式碼編輯器進行修改
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtHour = New System.Windows.Forms.MaskedTextBox
        Me.txtMinutes = New System.Windows.Forms.MaskedTextBox
        Me.txtSecond = New System.Windows.Forms.MaskedTextBox
        Me.numTime = New System.Windows.Forms.NumericUpDown
        Me.lblHour = New System.Windows.Forms.Label
        Me.txtMillionSecond = New System.Windows.Forms.MaskedTextBox
        Me.lblMinutes = New System.Windows.Forms.Label
        Me.lblSecond = New System.Windows.Forms.Label
        DirectCast(Me.numTime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtHour
        '
        Me.txtHour.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtHour.Location = New System.Drawing.Point(0, 2)
        Me.txtHour.Mask = "00"
        Me.txtHour.Name = "txtHour"
        Me.txtHour.Size = New System.Drawing.Size(15, 13)
        Me.txtHour.TabIndex = 0
        Me.txtHour.Text = "00"
        Me.txtHour.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtMinutes
        '
        Me.txtMinutes.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMinutes.Location = New System.Drawing.Point(25, 2)
        Me.txtMinutes.Mask = "00"
        Me.txtMinutes.Name = "txtMinutes"
        Me.txtMinutes.Size = New System.Drawing.Size(15, 13)
        Me.txtMinutes.TabIndex = 2
        Me.txtMinutes.Text = "00"
        Me.txtMinutes.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtSecond
        '
        Me.txtSecond.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSecond.Location = New System.Drawing.Point(50, 2)
        Me.txtSecond.Mask = "00"
        Me.txtSecond.Name = "txtSecond"
        Me.txtSecond.Size = New System.Drawing.Size(15, 13)
        Me.txtSecond.TabIndex = 4
        Me.txtSecond.Text = "00"
        Me.txtSecond.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'numTime
        '
        Me.numTime.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.numTime.Location = New System.Drawing.Point(95, 0)
        Me.numTime.Name = "numTime"
        Me.numTime.Size = New System.Drawing.Size(16, 16)
        Me.numTime.TabIndex = 7
        '
        'lblHour
        '
        Me.lblHour.BackColor = System.Drawing.SystemColors.Window
        Me.lblHour.Location = New System.Drawing.Point(15, 2)
        Me.lblHour.Name = "lblHour"
        Me.lblHour.Size = New System.Drawing.Size(10, 13)
        Me.lblHour.TabIndex = 1
        Me.lblHour.Text = ":"
        '
        'txtMillionSecond
        '
        Me.txtMillionSecond.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMillionSecond.Location = New System.Drawing.Point(75, 2)
        Me.txtMillionSecond.Mask = "000"
        Me.txtMillionSecond.Name = "txtMillionSecond"
        Me.txtMillionSecond.Size = New System.Drawing.Size(20, 13)
        Me.txtMillionSecond.TabIndex = 6
        Me.txtMillionSecond.Text = "000"
        Me.txtMillionSecond.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblMinutes
        '
        Me.lblMinutes.BackColor = System.Drawing.SystemColors.Window
        Me.lblMinutes.Location = New System.Drawing.Point(40, 2)
        Me.lblMinutes.Name = "lblMinutes"
        Me.lblMinutes.Size = New System.Drawing.Size(10, 13)
        Me.lblMinutes.TabIndex = 3
        Me.lblMinutes.Text = ":"
        '
        'lblSecond
        '
        Me.lblSecond.BackColor = System.Drawing.SystemColors.Window
        Me.lblSecond.Location = New System.Drawing.Point(65, 2)
        Me.lblSecond.Name = "lblSecond"
        Me.lblSecond.Size = New System.Drawing.Size(10, 13)
        Me.lblSecond.TabIndex = 5
        Me.lblSecond.Text = ":"
        '
        'TimeSelectionBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.lblSecond)
        Me.Controls.Add(Me.lblMinutes)
        Me.Controls.Add(Me.txtMillionSecond)
        Me.Controls.Add(Me.lblHour)
        Me.Controls.Add(Me.numTime)
        Me.Controls.Add(Me.txtSecond)
        Me.Controls.Add(Me.txtMinutes)
        Me.Controls.Add(Me.txtHour)
        Me.Name = "TimeSelectionBox"
        Me.Size = New System.Drawing.Size(111, 16)
        DirectCast(Me.numTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents txtHour As System.Windows.Forms.MaskedTextBox
    Private WithEvents txtMinutes As System.Windows.Forms.MaskedTextBox
    Private WithEvents txtSecond As System.Windows.Forms.MaskedTextBox
    Private WithEvents txtMillionSecond As System.Windows.Forms.MaskedTextBox
    Private WithEvents lblHour As System.Windows.Forms.Label
    Private WithEvents lblMinutes As System.Windows.Forms.Label
    Private WithEvents lblSecond As System.Windows.Forms.Label
    Private WithEvents numTime As System.Windows.Forms.NumericUpDown

End Class
