<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SyncRecordStatePanel
    Inherits ElvaRia.Upload.Manager.RecordStatePanel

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
        CType(Me.tblVideoInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tblVideoInfo
        '
        Me.tblVideoInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tblVideoInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblVideoInfo.Location = New System.Drawing.Point(0, 0)
        Me.tblVideoInfo.Size = New System.Drawing.Size(788, 247)
        '
        'colMdlVideoInfo
        '
        Me.colMdlVideoInfo.HeaderHeight = 30
        '
        'colVideoId
        '
        Me.colVideoId.Visible = False
        '
        'colVideoTitle
        '
        Me.colVideoTitle.Width = 480
        '
        'colVideoStatus
        '
        Me.colVideoStatus.Visible = False
        '
        'colVideoLink
        '
        Me.colVideoLink.Visible = False
        '
        'colUpdateTime
        '
        Me.colUpdateTime.Text = "Uploaded"
        Me.colUpdateTime.Width = 260
        '
        'SyncRecordStatePanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "SyncRecordStatePanel"
        Me.Size = New System.Drawing.Size(788, 247)
        CType(Me.tblVideoInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
