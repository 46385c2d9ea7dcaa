<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExportPanel
    Inherits ElvaRia.Upload.Manager.ContentPanel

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

    Private WithEvents btnExportExcel As ElvaRia.Upload.Manager.ImageButton

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnExportExcel = New ElvaRia.Upload.Manager.ImageButton()
        CType(Me.btnExportExcel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnExportExcel
        '
        Me.btnExportExcel.AvailableStates = ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Normal Or ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Activated Or ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.MouseHover
        Me.btnExportExcel.CurrentState = ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Normal
        Me.btnExportExcel.KeepActivatedState = True
        Me.btnExportExcel.Location = New System.Drawing.Point(0, 0)
        Me.btnExportExcel.Name = "btnExportExcel"
        Me.btnExportExcel.Size = New System.Drawing.Size(154, 38)
        Me.btnExportExcel.TabIndex = 0
        Me.btnExportExcel.TabStop = False
        '
        'ExportPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnExportExcel)
        Me.Name = "ExportPanel"
        Me.Size = New System.Drawing.Size(154, 38)
        CType(Me.btnExportExcel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
