<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QueueDisplayOptionPanel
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
        Me.cmbSelectedOptions = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cmbSelectedOptions
        '
        Me.cmbSelectedOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbSelectedOptions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSelectedOptions.FormattingEnabled = True
        Me.cmbSelectedOptions.Items.AddRange(New Object() {"Upload & Caching Queue"})
        Me.cmbSelectedOptions.Location = New System.Drawing.Point(0, 0)
        Me.cmbSelectedOptions.Name = "cmbSelectedOptions"
        Me.cmbSelectedOptions.Size = New System.Drawing.Size(143, 21)
        Me.cmbSelectedOptions.TabIndex = 0
        '
        'QueueDisplayOptionPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmbSelectedOptions)
        Me.Name = "QueueDisplayOptionPanel"
        Me.Size = New System.Drawing.Size(143, 21)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents cmbSelectedOptions As System.Windows.Forms.ComboBox

End Class
