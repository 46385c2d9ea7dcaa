<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VideoChapterProgressPanel
    Inherits ContentPanel

    'UserControl1 overrides dispose to clean up the component list.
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
		Me.tblFileInfo = New XPTable.Models.Table
		Me.mdlColumnInfo = New XPTable.Models.ColumnModel
		Me.imgColStatus = New XPTable.Models.ImageColumn
		Me.colChapterNumber = New XPTable.Models.NumberColumn
		Me.colChapterTitle = New XPTable.Models.TextColumn
		Me.colChapterProgress = New XPTable.Models.ProgressBarColumn
		Me.colChapterStatus = New XPTable.Models.TextColumn
		Me.imgIndicator = New XPTable.Models.ImageColumn
		Me.mdlFileData = New XPTable.Models.TableModel
		CType(Me.tblFileInfo, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'tblFileInfo
		'
		Me.tblFileInfo.ColumnModel = Me.mdlColumnInfo
		Me.tblFileInfo.ColumnResizing = False
		Me.tblFileInfo.CustomEditKey = System.Windows.Forms.Keys.None
		Me.tblFileInfo.Dock = System.Windows.Forms.DockStyle.Fill
		Me.tblFileInfo.EditStartAction = XPTable.Editors.EditStartAction.F2KeyPress
		Me.tblFileInfo.EnableToolTips = True
		Me.tblFileInfo.FullRowSelect = True
		Me.tblFileInfo.Location = New System.Drawing.Point(0, 0)
		Me.tblFileInfo.MultiSelect = True
		Me.tblFileInfo.Name = "tblFileInfo"
		Me.tblFileInfo.Size = New System.Drawing.Size(694, 235)
		Me.tblFileInfo.TabIndex = 1
		Me.tblFileInfo.TableModel = Me.mdlFileData
		Me.tblFileInfo.Text = "tblFileInfo"
		'
		'mdlColumnInfo
		'
		Me.mdlColumnInfo.Columns.AddRange(New XPTable.Models.Column() {Me.imgColStatus, Me.colChapterNumber, Me.colChapterTitle, Me.colChapterProgress, Me.colChapterStatus, Me.imgIndicator})
		Me.mdlColumnInfo.HeaderHeight = 25
		'
		'imgColStatus
		'
		Me.imgColStatus.Width = 25
		'
		'colChapterNumber
		'
		Me.colChapterNumber.Sortable = False
		Me.colChapterNumber.Text = "#"
		Me.colChapterNumber.Width = 25
		'
		'colChapterTitle
		'
		Me.colChapterTitle.NoWrap = True
		Me.colChapterTitle.Sortable = False
		Me.colChapterTitle.Text = "Title"
		Me.colChapterTitle.Width = 205
		'
		'colChapterProgress
		'
		Me.colChapterProgress.Alignment = XPTable.Models.ColumnAlignment.Center
		Me.colChapterProgress.Sortable = False
		Me.colChapterProgress.Text = "Progress"
		Me.colChapterProgress.Width = 195
		'
		'colChapterStatus
		'
		Me.colChapterStatus.Sortable = False
		Me.colChapterStatus.Text = "Status"
		Me.colChapterStatus.Width = 190
		'
		'imgIndicator
		'
		Me.imgIndicator.Sortable = False
		Me.imgIndicator.Width = 25
		'
		'mdlFileData
		'
		Me.mdlFileData.RowHeight = 20
		'
		'VideoChapterProgressPanel
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.tblFileInfo)
		Me.Name = "VideoChapterProgressPanel"
		Me.Size = New System.Drawing.Size(694, 235)
		CType(Me.tblFileInfo, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub
	Private WithEvents tblFileInfo As XPTable.Models.Table
	Private WithEvents mdlColumnInfo As XPTable.Models.ColumnModel
	Private WithEvents mdlFileData As XPTable.Models.TableModel
	Private WithEvents colChapterNumber As XPTable.Models.NumberColumn
	Private WithEvents colChapterTitle As XPTable.Models.TextColumn
	Private WithEvents colChapterStatus As XPTable.Models.TextColumn
	Private WithEvents colChapterProgress As XPTable.Models.ProgressBarColumn
	Private WithEvents imgColStatus As XPTable.Models.ImageColumn
	Private WithEvents imgIndicator As XPTable.Models.ImageColumn

End Class
