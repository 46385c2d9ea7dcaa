<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SchedulingPanelWithScheduleOnly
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SchedulingPanelWithScheduleOnly))
        Me.pnlVideoSync = New ElvaRia.Upload.Manager.VideoSyncSettingPanelInSingleTree()
        Me.lblSep01 = New ElvaRia.Upload.Manager.HorizontalDivider()
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlVideoSync
        '
        Me.pnlVideoSync.BackColor = System.Drawing.Color.Transparent
        Me.pnlVideoSync.Location = New System.Drawing.Point(0, 10)
        Me.pnlVideoSync.Name = "pnlVideoSync"
        Me.pnlVideoSync.Services = Nothing
        Me.pnlVideoSync.Size = New System.Drawing.Size(788, 439)
        Me.pnlVideoSync.TabIndex = 0
        '
        'lblSep01
        '
        Me.lblSep01.BackgroundImage = CType(resources.GetObject("lblSep01.BackgroundImage"), System.Drawing.Image)
        Me.lblSep01.Location = New System.Drawing.Point(3, 5)
        Me.lblSep01.Name = "lblSep01"
        Me.lblSep01.Size = New System.Drawing.Size(785, 2)
        Me.lblSep01.TabIndex = 6
        Me.lblSep01.TabStop = False
        '
        'SchedulingPanelWithScheduleOnly
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblSep01)
        Me.Controls.Add(Me.pnlVideoSync)
        Me.Name = "SchedulingPanelWithScheduleOnly"
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents pnlVideoSync As VideoSyncSettingPanelInSingleTree
    Private WithEvents lblSep01 As HorizontalDivider

End Class
