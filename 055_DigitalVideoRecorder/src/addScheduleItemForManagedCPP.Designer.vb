<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class addScheduleItemForManagedCPP
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (disposing) Then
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(addScheduleItemForManagedCPP))
        Me.startDateTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.stopTime12Label = New System.Windows.Forms.Label()
        Me.startTime12Label = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.scheduledStopMinuteNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.scheduledStopHourNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.scheduledStartMinuteNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.scheduledStartHourNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.recordModeComboBox = New System.Windows.Forms.ComboBox()
        Me.sourceLabel = New System.Windows.Forms.Label()
        Me.channelComboBox = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        CType(Me.scheduledStopMinuteNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.scheduledStopHourNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.scheduledStartMinuteNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.scheduledStartHourNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'startDateTimePicker
        '
        Me.startDateTimePicker.CalendarForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.startDateTimePicker.CalendarMonthBackground = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.startDateTimePicker.Location = New System.Drawing.Point(72, 16)
        Me.startDateTimePicker.Name = "startDateTimePicker"
        Me.startDateTimePicker.Size = New System.Drawing.Size(224, 23)
        Me.startDateTimePicker.TabIndex = 0
        Me.startDateTimePicker.Value = New Date(2007, 1, 19, 0, 0, 0, 0)
        '
        'stopTime12Label
        '
        Me.stopTime12Label.Location = New System.Drawing.Point(224, 80)
        Me.stopTime12Label.Name = "stopTime12Label"
        Me.stopTime12Label.Size = New System.Drawing.Size(72, 20)
        Me.stopTime12Label.TabIndex = 31
        Me.stopTime12Label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'startTime12Label
        '
        Me.startTime12Label.Location = New System.Drawing.Point(224, 48)
        Me.startTime12Label.Name = "startTime12Label"
        Me.startTime12Label.Size = New System.Drawing.Size(72, 20)
        Me.startTime12Label.TabIndex = 30
        Me.startTime12Label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(112, 80)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(8, 20)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = ":"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(112, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(8, 20)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = ":"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'scheduledStopMinuteNumericUpDown
        '
        Me.scheduledStopMinuteNumericUpDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.scheduledStopMinuteNumericUpDown.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.scheduledStopMinuteNumericUpDown.Location = New System.Drawing.Point(120, 80)
        Me.scheduledStopMinuteNumericUpDown.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.scheduledStopMinuteNumericUpDown.Name = "scheduledStopMinuteNumericUpDown"
        Me.scheduledStopMinuteNumericUpDown.Size = New System.Drawing.Size(40, 23)
        Me.scheduledStopMinuteNumericUpDown.TabIndex = 5
        '
        'scheduledStopHourNumericUpDown
        '
        Me.scheduledStopHourNumericUpDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.scheduledStopHourNumericUpDown.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.scheduledStopHourNumericUpDown.Location = New System.Drawing.Point(72, 80)
        Me.scheduledStopHourNumericUpDown.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.scheduledStopHourNumericUpDown.Name = "scheduledStopHourNumericUpDown"
        Me.scheduledStopHourNumericUpDown.Size = New System.Drawing.Size(40, 23)
        Me.scheduledStopHourNumericUpDown.TabIndex = 4
        '
        'scheduledStartMinuteNumericUpDown
        '
        Me.scheduledStartMinuteNumericUpDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.scheduledStartMinuteNumericUpDown.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.scheduledStartMinuteNumericUpDown.Location = New System.Drawing.Point(120, 48)
        Me.scheduledStartMinuteNumericUpDown.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.scheduledStartMinuteNumericUpDown.Name = "scheduledStartMinuteNumericUpDown"
        Me.scheduledStartMinuteNumericUpDown.Size = New System.Drawing.Size(40, 23)
        Me.scheduledStartMinuteNumericUpDown.TabIndex = 2
        '
        'scheduledStartHourNumericUpDown
        '
        Me.scheduledStartHourNumericUpDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.scheduledStartHourNumericUpDown.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.scheduledStartHourNumericUpDown.Location = New System.Drawing.Point(72, 48)
        Me.scheduledStartHourNumericUpDown.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.scheduledStartHourNumericUpDown.Name = "scheduledStartHourNumericUpDown"
        Me.scheduledStartHourNumericUpDown.Size = New System.Drawing.Size(40, 23)
        Me.scheduledStartHourNumericUpDown.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 80)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 16)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "Stop Time:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(64, 16)
        Me.Label4.TabIndex = 18
        Me.Label4.Text = "Start Time:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 16)
        Me.Label1.TabIndex = 32
        Me.Label1.Text = "Date:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'recordModeComboBox
        '
        Me.recordModeComboBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.recordModeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.recordModeComboBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.recordModeComboBox.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.recordModeComboBox.Location = New System.Drawing.Point(72, 112)
        Me.recordModeComboBox.Name = "recordModeComboBox"
        Me.recordModeComboBox.Size = New System.Drawing.Size(180, 23)
        Me.recordModeComboBox.TabIndex = 7
        '
        'sourceLabel
        '
        Me.sourceLabel.Location = New System.Drawing.Point(8, 112)
        Me.sourceLabel.Name = "sourceLabel"
        Me.sourceLabel.Size = New System.Drawing.Size(64, 16)
        Me.sourceLabel.TabIndex = 34
        Me.sourceLabel.Text = "Source:"
        Me.sourceLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'channelComboBox
        '
        Me.channelComboBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.channelComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.channelComboBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.channelComboBox.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.channelComboBox.Location = New System.Drawing.Point(72, 136)
        Me.channelComboBox.Name = "channelComboBox"
        Me.channelComboBox.Size = New System.Drawing.Size(180, 23)
        Me.channelComboBox.TabIndex = 8
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(160, 80)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(32, 20)
        Me.Label8.TabIndex = 25
        Me.Label8.Text = ":  00"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(160, 48)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(32, 20)
        Me.Label9.TabIndex = 27
        Me.Label9.Text = ":  00"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnCancel
        '
        Me.btnCancel.BackgroundImage = My.Resources.Resources.button_136x24
        Me.btnCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatAppearance.BorderSize = 0
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.Location = New System.Drawing.Point(156, 170)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 24)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnOK.BackgroundImage = My.Resources.Resources.button_136x24
        Me.btnOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnOK.FlatAppearance.BorderSize = 0
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOK.Location = New System.Drawing.Point(52, 170)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(96, 24)
        Me.btnOK.TabIndex = 9
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = False
        '
        'addScheduleItemForManagedCPP
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(304, 208)
        Me.Controls.Add(Me.channelComboBox)
        Me.Controls.Add(Me.sourceLabel)
        Me.Controls.Add(Me.recordModeComboBox)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.stopTime12Label)
        Me.Controls.Add(Me.startTime12Label)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.scheduledStopMinuteNumericUpDown)
        Me.Controls.Add(Me.scheduledStopHourNumericUpDown)
        Me.Controls.Add(Me.scheduledStartMinuteNumericUpDown)
        Me.Controls.Add(Me.scheduledStartHourNumericUpDown)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.startDateTimePicker)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "addScheduleItemForManagedCPP"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add New Schedule Item"
        CType(Me.scheduledStopMinuteNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.scheduledStopHourNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.scheduledStartMinuteNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.scheduledStartHourNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents Label8 As System.Windows.Forms.Label
    Private WithEvents Label9 As System.Windows.Forms.Label
    Private WithEvents stopTime12Label As System.Windows.Forms.Label
    Private WithEvents startTime12Label As System.Windows.Forms.Label
    Private WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents scheduledStopMinuteNumericUpDown As System.Windows.Forms.NumericUpDown
    Private WithEvents scheduledStopHourNumericUpDown As System.Windows.Forms.NumericUpDown
    Private WithEvents scheduledStartMinuteNumericUpDown As System.Windows.Forms.NumericUpDown
    Private WithEvents scheduledStartHourNumericUpDown As System.Windows.Forms.NumericUpDown
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents startDateTimePicker As System.Windows.Forms.DateTimePicker
    Private WithEvents sourceLabel As System.Windows.Forms.Label
    Private WithEvents recordModeComboBox As System.Windows.Forms.ComboBox
    Private WithEvents channelComboBox As System.Windows.Forms.ComboBox
End Class
