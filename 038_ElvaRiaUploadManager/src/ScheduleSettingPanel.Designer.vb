<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ScheduleSettingPanel
    Inherits ContentPanel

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
        Me.cmbScheduleSelection = New System.Windows.Forms.ComboBox()
        Me.picScheduleTimeLogo = New System.Windows.Forms.PictureBox()
        Me.btnApply = New ElvaRia.Upload.Manager.GlassButton()
        Me.lblScheduleSelectionTitle = New System.Windows.Forms.Label()
        CType(Me.picScheduleTimeLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbScheduleSelection
        '
        Me.cmbScheduleSelection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbScheduleSelection.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbScheduleSelection.FormattingEnabled = True
        Me.cmbScheduleSelection.Location = New System.Drawing.Point(110, 9)
        Me.cmbScheduleSelection.Name = "cmbScheduleSelection"
        Me.cmbScheduleSelection.Size = New System.Drawing.Size(275, 21)
        Me.cmbScheduleSelection.TabIndex = 1
        '
        'picScheduleTimeLogo
        '
        Me.picScheduleTimeLogo.Location = New System.Drawing.Point(728, 0)
        Me.picScheduleTimeLogo.Name = "picScheduleTimeLogo"
        Me.picScheduleTimeLogo.Size = New System.Drawing.Size(35, 34)
        Me.picScheduleTimeLogo.TabIndex = 1
        Me.picScheduleTimeLogo.TabStop = False
        Me.picScheduleTimeLogo.Visible = False
        '
        'btnApply
        '
        Me.btnApply.BackColor = System.Drawing.Color.Gainsboro
        Me.btnApply.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnApply.ForeColor = System.Drawing.Color.Orange
        Me.btnApply.GlowColor = System.Drawing.Color.White
        Me.btnApply.InnerBorderColor = System.Drawing.Color.LightGray
        Me.btnApply.Location = New System.Drawing.Point(391, 7)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.OuterBorderColor = System.Drawing.Color.Transparent
        Me.btnApply.Size = New System.Drawing.Size(93, 23)
        Me.btnApply.TabIndex = 2
        Me.btnApply.Text = "Apply"
        '
        'lblScheduleSelectionTitle
        '
        Me.lblScheduleSelectionTitle.AutoSize = True
        Me.lblScheduleSelectionTitle.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScheduleSelectionTitle.Location = New System.Drawing.Point(3, 10)
        Me.lblScheduleSelectionTitle.Name = "lblScheduleSelectionTitle"
        Me.lblScheduleSelectionTitle.Size = New System.Drawing.Size(101, 16)
        Me.lblScheduleSelectionTitle.TabIndex = 0
        Me.lblScheduleSelectionTitle.Text = "Run uploads:"
        '
        'ScheduleSettingPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblScheduleSelectionTitle)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.picScheduleTimeLogo)
        Me.Controls.Add(Me.cmbScheduleSelection)
        Me.Name = "ScheduleSettingPanel"
        Me.Size = New System.Drawing.Size(791, 34)
        CType(Me.picScheduleTimeLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents cmbScheduleSelection As System.Windows.Forms.ComboBox
    Private WithEvents picScheduleTimeLogo As System.Windows.Forms.PictureBox
    Private WithEvents lblScheduleSelectionTitle As System.Windows.Forms.Label
    Private WithEvents btnApply As GlassButton
End Class
