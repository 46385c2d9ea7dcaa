<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class pnlInputDelay
    Inherits System.Windows.Forms.UserControl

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
        Me.grbInputDelay = New System.Windows.Forms.GroupBox
        Me.txtInputDelayDescription = New System.Windows.Forms.TextBox
        Me.lblInputDelayMeasurement = New System.Windows.Forms.Label
        Me.numInputDelay = New System.Windows.Forms.NumericUpDown
        Me.lblInputDelay = New System.Windows.Forms.Label
        Me.trkInputDelay = New System.Windows.Forms.TrackBar
        Me.grbInputDelay.SuspendLayout()
        CType(Me.numInputDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trkInputDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grbInputDelay
        '
        Me.grbInputDelay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbInputDelay.Controls.Add(Me.txtInputDelayDescription)
        Me.grbInputDelay.Controls.Add(Me.lblInputDelayMeasurement)
        Me.grbInputDelay.Controls.Add(Me.numInputDelay)
        Me.grbInputDelay.Controls.Add(Me.lblInputDelay)
        Me.grbInputDelay.Controls.Add(Me.trkInputDelay)
        Me.grbInputDelay.Location = New System.Drawing.Point(9, 3)
        Me.grbInputDelay.Name = "grbInputDelay"
        Me.grbInputDelay.Size = New System.Drawing.Size(415, 200)
        Me.grbInputDelay.TabIndex = 0
        Me.grbInputDelay.TabStop = False
        Me.grbInputDelay.Text = "Input Delay"
        '
        'txtInputDelayDescription
        '
        Me.txtInputDelayDescription.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtInputDelayDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtInputDelayDescription.Location = New System.Drawing.Point(20, 91)
        Me.txtInputDelayDescription.Multiline = True
        Me.txtInputDelayDescription.Name = "txtInputDelayDescription"
        Me.txtInputDelayDescription.ReadOnly = True
        Me.txtInputDelayDescription.Size = New System.Drawing.Size(379, 97)
        Me.txtInputDelayDescription.TabIndex = 7
        '
        'lblInputDelayMeasurement
        '
        Me.lblInputDelayMeasurement.AutoSize = True
        Me.lblInputDelayMeasurement.Location = New System.Drawing.Point(144, 67)
        Me.lblInputDelayMeasurement.Name = "lblInputDelayMeasurement"
        Me.lblInputDelayMeasurement.Size = New System.Drawing.Size(63, 13)
        Me.lblInputDelayMeasurement.TabIndex = 6
        Me.lblInputDelayMeasurement.Text = "milliseconds"
        '
        'numInputDelay
        '
        Me.numInputDelay.Location = New System.Drawing.Point(85, 65)
        Me.numInputDelay.Maximum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numInputDelay.Minimum = New Decimal(New Integer() {5000, 0, 0, -2147483648})
        Me.numInputDelay.Name = "numInputDelay"
        Me.numInputDelay.Size = New System.Drawing.Size(56, 20)
        Me.numInputDelay.TabIndex = 5
        Me.numInputDelay.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numInputDelay.Value = New Decimal(New Integer() {5000, 0, 0, -2147483648})
        '
        'lblInputDelay
        '
        Me.lblInputDelay.AutoSize = True
        Me.lblInputDelay.Location = New System.Drawing.Point(17, 67)
        Me.lblInputDelay.Name = "lblInputDelay"
        Me.lblInputDelay.Size = New System.Drawing.Size(62, 13)
        Me.lblInputDelay.TabIndex = 4
        Me.lblInputDelay.Text = "Input delay:"
        '
        'trkInputDelay
        '
        Me.trkInputDelay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trkInputDelay.Location = New System.Drawing.Point(6, 19)
        Me.trkInputDelay.Maximum = 0
        Me.trkInputDelay.Minimum = -5000
        Me.trkInputDelay.Name = "trkInputDelay"
        Me.trkInputDelay.Size = New System.Drawing.Size(403, 45)
        Me.trkInputDelay.TabIndex = 3
        '
        'pnlTextEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grbInputDelay)
        Me.Name = "pnlTextEdit"
        Me.Size = New System.Drawing.Size(433, 333)
        Me.grbInputDelay.ResumeLayout(False)
        Me.grbInputDelay.PerformLayout()
        CType(Me.numInputDelay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trkInputDelay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents grbInputDelay As System.Windows.Forms.GroupBox
    Private WithEvents trkInputDelay As System.Windows.Forms.TrackBar
    Private WithEvents lblInputDelay As System.Windows.Forms.Label
    Private WithEvents numInputDelay As System.Windows.Forms.NumericUpDown
    Private WithEvents lblInputDelayMeasurement As System.Windows.Forms.Label
    Private WithEvents txtInputDelayDescription As System.Windows.Forms.TextBox

End Class
