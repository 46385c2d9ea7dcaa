<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServiceControllerPanel
    Inherits ContentPanel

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
        Me.btnStartService = New ElvaRia.Upload.Manager.ImageButton()
        Me.btnStopService = New ElvaRia.Upload.Manager.ImageButton()
        CType(Me.btnStartService, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnStopService, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnStartService
        '
        Me.btnStartService.AvailableStates = ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Normal Or ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Activated Or ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.MouseHover
        Me.btnStartService.CurrentState = ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Normal
        Me.btnStartService.KeepActivatedState = True
        Me.btnStartService.Location = New System.Drawing.Point(0, 0)
        Me.btnStartService.Name = "btnStartService"
        Me.btnStartService.Size = New System.Drawing.Size(154, 38)
        Me.btnStartService.TabIndex = 9
        Me.btnStartService.TabStop = False
        '
        'btnStopService
        '
        Me.btnStopService.AvailableStates = ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Normal Or ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Activated Or ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.MouseHover
        Me.btnStopService.CurrentState = ElvaRia.Upload.Manager.ImageButton.ImageButtonStates.Normal
        Me.btnStopService.KeepActivatedState = True
        Me.btnStopService.Location = New System.Drawing.Point(0, 0)
        Me.btnStopService.Name = "btnStopService"
        Me.btnStopService.Size = New System.Drawing.Size(154, 38)
        Me.btnStopService.TabIndex = 10
        Me.btnStopService.TabStop = False
        '
        'ServiceControllerPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnStartService)
        Me.Controls.Add(Me.btnStopService)
        Me.Name = "ServiceControllerPanel"
        Me.Size = New System.Drawing.Size(154, 38)
        CType(Me.btnStartService, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnStopService, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnStartService As ImageButton
    Private WithEvents btnStopService As ImageButton
End Class
