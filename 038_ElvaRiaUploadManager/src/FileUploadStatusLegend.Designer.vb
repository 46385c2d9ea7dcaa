<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FileUploadStatusLegend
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
        Me.lblLegendName = New System.Windows.Forms.Label()
        Me.picLegend = New System.Windows.Forms.PictureBox()
        CType(Me.picLegend, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblLegendName
        '
        Me.lblLegendName.AutoSize = True
        Me.lblLegendName.Location = New System.Drawing.Point(28, 4)
        Me.lblLegendName.Name = "lblLegendName"
        Me.lblLegendName.Size = New System.Drawing.Size(27, 13)
        Me.lblLegendName.TabIndex = 1
        Me.lblLegendName.Text = "Title"
        '
        'picLegend
        '
        Me.picLegend.Location = New System.Drawing.Point(0, 0)
        Me.picLegend.Name = "picLegend"
        Me.picLegend.Size = New System.Drawing.Size(22, 20)
        Me.picLegend.TabIndex = 0
        Me.picLegend.TabStop = False
        '
        'FileUploadStatusLegend
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblLegendName)
        Me.Controls.Add(Me.picLegend)
        Me.Name = "FileUploadStatusLegend"
        Me.Size = New System.Drawing.Size(62, 20)
        CType(Me.picLegend, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private WithEvents picLegend As System.Windows.Forms.PictureBox
    Private WithEvents lblLegendName As System.Windows.Forms.Label
End Class
