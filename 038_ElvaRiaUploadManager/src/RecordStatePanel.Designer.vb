<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RecordStatePanel
    Inherits Manager.ContentPanel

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
        Me.colMdlVideoInfo = New XPTable.Models.ColumnModel()
        Me.colVideoId = New XPTable.Models.NumberColumn()
        Me.colVideoTitle = New XPTable.Models.TextColumn()
        Me.colVideoStatus = New XPTable.Models.TextColumn()
        Me.colVideoLink = New XPTable.Models.TextColumn()
        Me.colUpdateTime = New XPTable.Models.TextColumn()
        Me.tblMdlVideoInfo = New XPTable.Models.TableModel()
        Me.tblVideoInfo = New XPTable.Models.Table()
        CType(Me.tblVideoInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'colMdlVideoInfo
        '
        Me.colMdlVideoInfo.Columns.AddRange(New XPTable.Models.Column() {Me.colVideoId, Me.colVideoTitle, Me.colVideoStatus, Me.colVideoLink, Me.colUpdateTime})
        Me.colMdlVideoInfo.HeaderHeight = 25
        '
        'colVideoId
        '
        Me.colVideoId.Text = "ID"
        '
        'colVideoTitle
        '
        Me.colVideoTitle.Editable = False
        Me.colVideoTitle.Text = "Title"
        Me.colVideoTitle.Width = 250
        '
        'colVideoStatus
        '
        Me.colVideoStatus.Editable = False
        Me.colVideoStatus.NoWrap = True
        Me.colVideoStatus.Text = "Status"
        Me.colVideoStatus.Width = 100
        '
        'colVideoLink
        '
        Me.colVideoLink.Text = "Link"
        Me.colVideoLink.Width = 150
        '
        'colUpdateTime
        '
        Me.colUpdateTime.Editable = False
        Me.colUpdateTime.Text = "Synchronised"
        Me.colUpdateTime.Width = 150
        '
        'tblMdlVideoInfo
        '
        Me.tblMdlVideoInfo.RowHeight = 20
        '
        'tblVideoInfo
        '
        Me.tblVideoInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tblVideoInfo.ColumnModel = Me.colMdlVideoInfo
        Me.tblVideoInfo.ColumnResizing = False
        Me.tblVideoInfo.CustomEditKey = System.Windows.Forms.Keys.None
        Me.tblVideoInfo.EditStartAction = CType(3, XPTable.Editors.EditStartAction)
        Me.tblVideoInfo.EnableToolTips = True
        Me.tblVideoInfo.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tblVideoInfo.FullRowSelect = True
        Me.tblVideoInfo.HeaderFont = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tblVideoInfo.Location = New System.Drawing.Point(3, 3)
        Me.tblVideoInfo.Name = "tblVideoInfo"
        Me.tblVideoInfo.NoItemsText = ""
        Me.tblVideoInfo.Size = New System.Drawing.Size(785, 429)
        Me.tblVideoInfo.TabIndex = 2
        Me.tblVideoInfo.TableModel = Me.tblMdlVideoInfo
        Me.tblVideoInfo.Text = "VideoInfoTable"
        '
        'RecordStatePanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.tblVideoInfo)
        Me.Name = "RecordStatePanel"
        Me.Size = New System.Drawing.Size(791, 435)
        CType(Me.tblVideoInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Protected WithEvents tblVideoInfo As XPTable.Models.Table
    Protected WithEvents colMdlVideoInfo As XPTable.Models.ColumnModel
    Protected WithEvents tblMdlVideoInfo As XPTable.Models.TableModel
    Protected WithEvents colVideoId As XPTable.Models.NumberColumn
    Protected WithEvents colVideoTitle As XPTable.Models.TextColumn
    Protected WithEvents colVideoStatus As XPTable.Models.TextColumn
    Protected WithEvents colVideoLink As XPTable.Models.TextColumn
    Protected WithEvents colUpdateTime As XPTable.Models.TextColumn

End Class
