<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RecordFilterPanelForProcessingRecord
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
        Me.cmbIndicatorList = New System.Windows.Forms.ComboBox()
        Me.cmbStatusFilter = New System.Windows.Forms.ComboBox()
        Me.cmbCategoryFilter = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cmbIndicatorList
        '
        Me.cmbIndicatorList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbIndicatorList.FormattingEnabled = True
        Me.cmbIndicatorList.Location = New System.Drawing.Point(626, 0)
        Me.cmbIndicatorList.Name = "cmbIndicatorList"
        Me.cmbIndicatorList.Size = New System.Drawing.Size(69, 21)
        Me.cmbIndicatorList.TabIndex = 2
        '
        'cmbStatusFilter
        '
        Me.cmbStatusFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStatusFilter.FormattingEnabled = True
        Me.cmbStatusFilter.Location = New System.Drawing.Point(526, 0)
        Me.cmbStatusFilter.Name = "cmbStatusFilter"
        Me.cmbStatusFilter.Size = New System.Drawing.Size(94, 21)
        Me.cmbStatusFilter.TabIndex = 1
        '
        'cmbCategoryFilter
        '
        Me.cmbCategoryFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCategoryFilter.FormattingEnabled = True
        Me.cmbCategoryFilter.Location = New System.Drawing.Point(76, 0)
        Me.cmbCategoryFilter.Name = "cmbCategoryFilter"
        Me.cmbCategoryFilter.Size = New System.Drawing.Size(444, 21)
        Me.cmbCategoryFilter.TabIndex = 0
        '
        'RecordFilterPanelForProcessingRecord
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmbIndicatorList)
        Me.Controls.Add(Me.cmbStatusFilter)
        Me.Controls.Add(Me.cmbCategoryFilter)
        Me.Name = "RecordFilterPanelForProcessingRecord"
        Me.Size = New System.Drawing.Size(791, 21)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents cmbIndicatorList As System.Windows.Forms.ComboBox
    Private WithEvents cmbStatusFilter As System.Windows.Forms.ComboBox
    Private WithEvents cmbCategoryFilter As System.Windows.Forms.ComboBox
End Class
