<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SchedulingPanel
    Inherits ElvaRia.Upload.Manager.ContentPanel

    'Component overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SchedulingPanel))
        Me.pnlVideoSync = New ElvaRia.Upload.Manager.VideoSyncSettingPanelInSingleTree
        Me.lblSep02 = New ElvaRia.Upload.Manager.HorizontalDivider
        Me.lblSep01 = New ElvaRia.Upload.Manager.HorizontalDivider
        Me.pnlSchedulingSettings = New ElvaRia.Upload.Manager.ScheduleSettingPanel
        CType(Me.lblSep02, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlVideoSync
        '
        Me.pnlVideoSync.BackColor = System.Drawing.Color.Transparent
        Me.pnlVideoSync.Location = New System.Drawing.Point(0, 63)
        Me.pnlVideoSync.Name = "pnlVideoSync"
        Me.pnlVideoSync.Services = Nothing
        Me.pnlVideoSync.Size = New System.Drawing.Size(791, 386)
        Me.pnlVideoSync.TabIndex = 1
        '
        'lblSep02
        '
        Me.lblSep02.BackgroundImage = CType(resources.GetObject("lblSep02.BackgroundImage"), System.Drawing.Image)
        Me.lblSep02.Location = New System.Drawing.Point(3, 59)
        Me.lblSep02.Name = "lblSep02"
        Me.lblSep02.Size = New System.Drawing.Size(791, 2)
        Me.lblSep02.TabIndex = 3
        Me.lblSep02.TabStop = False
        '
        'lblSep01
        '
        Me.lblSep01.BackgroundImage = CType(resources.GetObject("lblSep01.BackgroundImage"), System.Drawing.Image)
        Me.lblSep01.Location = New System.Drawing.Point(3, 5)
        Me.lblSep01.Name = "lblSep01"
        Me.lblSep01.Size = New System.Drawing.Size(785, 2)
        Me.lblSep01.TabIndex = 2
        Me.lblSep01.TabStop = False
        '
        'pnlSchedulingSettings
        '
        Me.pnlSchedulingSettings.BackColor = System.Drawing.Color.Transparent
        Me.pnlSchedulingSettings.Location = New System.Drawing.Point(0, 14)
        Me.pnlSchedulingSettings.Name = "pnlSchedulingSettings"
        Me.pnlSchedulingSettings.Services = Nothing
        Me.pnlSchedulingSettings.Size = New System.Drawing.Size(791, 34)
        Me.pnlSchedulingSettings.TabIndex = 0
        '
        'SchedulingPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlVideoSync)
        Me.Controls.Add(Me.lblSep02)
        Me.Controls.Add(Me.lblSep01)
        Me.Controls.Add(Me.pnlSchedulingSettings)
        Me.Name = "SchedulingPanel"
        CType(Me.lblSep02, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblSep01, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents pnlSchedulingSettings As ScheduleSettingPanel
    Private WithEvents lblSep01 As HorizontalDivider
    Private WithEvents lblSep02 As HorizontalDivider
    Private WithEvents pnlVideoSync As VideoSyncSettingPanelInSingleTree

End Class
