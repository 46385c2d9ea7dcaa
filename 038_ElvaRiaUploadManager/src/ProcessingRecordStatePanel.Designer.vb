<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProcessingRecordStatePanel
    Inherits RecordStatePanel

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.colIndictor = New XPTable.Models.ImageColumn()
        CType(Me.tblVideoInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tblVideoInfo
        '
        Me.tblVideoInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tblVideoInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblVideoInfo.Location = New System.Drawing.Point(0, 0)
        Me.tblVideoInfo.Size = New System.Drawing.Size(788, 429)
        '
        'colMdlVideoInfo
        '
        Me.colMdlVideoInfo.Columns.AddRange(New XPTable.Models.Column() {Me.colIndictor})
        Me.colVideoId.Sortable = False
        Me.colVideoTitle.Sortable = False
        Me.colVideoTitle.Width = 325
        Me.colVideoStatus.NoWrap = False
        Me.colVideoStatus.Sortable = False
        Me.colVideoStatus.Width = 325
        Me.colVideoLink.Visible = False
        Me.colUpdateTime.Visible = False
        '
        'colIndictor
        '
        Me.colIndictor.Alignment = XPTable.Models.ColumnAlignment.Center
        Me.colIndictor.Sortable = False
        Me.colIndictor.Text = ""
        Me.colIndictor.Width = 25
        '
        'ProcessingRecordStatePanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "ProcessingRecordStatePanel"
        Me.Size = New System.Drawing.Size(788, 429)
        CType(Me.tblVideoInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents colIndictor As XPTable.Models.ImageColumn
End Class
