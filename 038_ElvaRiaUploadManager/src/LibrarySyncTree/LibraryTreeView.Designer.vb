Namespace LibrarySyncTree
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LibraryTreeView
    Inherits ContentPanel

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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tvLibraryContent = New LibraryTreeViewBase()
        Me.cmLibraryContent = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.miLibraryContentScheduleUpload = New System.Windows.Forms.ToolStripMenuItem()
        Me.miLibraryContentRemoveUpload = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmLibraryContent.SuspendLayout()
        Me.SuspendLayout()
        '
        'tvLibraryContent
        '
        Me.tvLibraryContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvLibraryContent.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.tvLibraryContent.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvLibraryContent.FullRowSelect = True
        Me.tvLibraryContent.Location = New System.Drawing.Point(0, 0)
        Me.tvLibraryContent.Name = "tvLibraryContent"
        Me.tvLibraryContent.ShowRootLines = False
        Me.tvLibraryContent.Size = New System.Drawing.Size(551, 321)
        Me.tvLibraryContent.TabIndex = 0
        '
        'cmLibraryContent
        '
        Me.cmLibraryContent.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miLibraryContentScheduleUpload, Me.miLibraryContentRemoveUpload})
        Me.cmLibraryContent.Name = "cmLibraryContent"
        Me.cmLibraryContent.Size = New System.Drawing.Size(154, 70)
        '
        'miLibraryContentScheduleUpload
        '
        Me.miLibraryContentScheduleUpload.Name = "miLibraryContentScheduleUpload"
        Me.miLibraryContentScheduleUpload.Size = New System.Drawing.Size(153, 22)
        Me.miLibraryContentScheduleUpload.Text = "Enable Upload"
        '
        'miLibraryContentRemoveUpload
        '
        Me.miLibraryContentRemoveUpload.Name = "miLibraryContentRemoveUpload"
        Me.miLibraryContentRemoveUpload.Size = New System.Drawing.Size(153, 22)
        Me.miLibraryContentRemoveUpload.Text = "Disable Upload"
        '
        'LibraryTreeView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tvLibraryContent)
        Me.Name = "LibraryTreeView"
        Me.Size = New System.Drawing.Size(551, 321)
        Me.cmLibraryContent.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents tvLibraryContent As LibraryTreeViewBase
    Private WithEvents cmLibraryContent As System.Windows.Forms.ContextMenuStrip
    Private WithEvents miLibraryContentScheduleUpload As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents miLibraryContentRemoveUpload As System.Windows.Forms.ToolStripMenuItem

End Class
End Namespace
