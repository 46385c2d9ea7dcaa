<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QueuedNotCompatibleRecordDetailsForm
	Inherits System.Windows.Forms.Form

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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(QueuedNotCompatibleRecordDetailsForm))
		Me.cmbViewSelection = New System.Windows.Forms.ComboBox()
		Me.lblViewIn = New System.Windows.Forms.Label()
		Me.pnlLibraryList = New ElvaRia.Upload.Manager.QueuedNotCompatibleRecordList()
		Me.pnlLibraryTree = New ElvaRia.Upload.Manager.QueuedNotCompatibleRecordTree()
		Me.SuspendLayout()
		'
		'cmbViewSelection
		'
		Me.cmbViewSelection.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmbViewSelection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbViewSelection.FormattingEnabled = True
		Me.cmbViewSelection.Location = New System.Drawing.Point(586, 12)
		Me.cmbViewSelection.Name = "cmbViewSelection"
		Me.cmbViewSelection.Size = New System.Drawing.Size(87, 21)
		Me.cmbViewSelection.TabIndex = 3
		'
		'lblViewIn
		'
		Me.lblViewIn.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblViewIn.AutoSize = True
		Me.lblViewIn.Location = New System.Drawing.Point(483, 15)
		Me.lblViewIn.Name = "lblViewIn"
		Me.lblViewIn.Size = New System.Drawing.Size(97, 13)
		Me.lblViewIn.TabIndex = 4
		Me.lblViewIn.Text = "Organise videos in:"
		'
		'pnlLibraryList
		'
		Me.pnlLibraryList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.pnlLibraryList.BackColor = System.Drawing.Color.Transparent
		Me.pnlLibraryList.Location = New System.Drawing.Point(12, 43)
		Me.pnlLibraryList.Name = "pnlLibraryList"
		Me.pnlLibraryList.Services = Nothing
		Me.pnlLibraryList.Size = New System.Drawing.Size(661, 348)
		Me.pnlLibraryList.TabIndex = 5
		'
		'pnlLibraryTree
		'
		Me.pnlLibraryTree.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.pnlLibraryTree.BackColor = System.Drawing.Color.Transparent
		Me.pnlLibraryTree.Location = New System.Drawing.Point(12, 43)
		Me.pnlLibraryTree.Name = "pnlLibraryTree"
		Me.pnlLibraryTree.Services = Nothing
		Me.pnlLibraryTree.Size = New System.Drawing.Size(661, 348)
		Me.pnlLibraryTree.TabIndex = 2
		'
		'QueuedNotCompatibleRecordDetailsForm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(685, 403)
		Me.Controls.Add(Me.pnlLibraryList)
		Me.Controls.Add(Me.lblViewIn)
		Me.Controls.Add(Me.cmbViewSelection)
		Me.Controls.Add(Me.pnlLibraryTree)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "QueuedNotCompatibleRecordDetailsForm"
		Me.Text = "ElvaRia Online Manager "
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents QueuedNotCompatibleRecordTree1 As ElvaRia.Upload.Manager.QueuedNotCompatibleRecordTree
	Private WithEvents pnlLibraryTree As ElvaRia.Upload.Manager.QueuedNotCompatibleRecordTree
	Private WithEvents cmbViewSelection As System.Windows.Forms.ComboBox
	Private WithEvents lblViewIn As System.Windows.Forms.Label
	Private WithEvents pnlLibraryList As ElvaRia.Upload.Manager.QueuedNotCompatibleRecordList
End Class
