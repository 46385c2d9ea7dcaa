<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VideoTitlePanel
    Inherits ContentPanel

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
        Me.components = New System.ComponentModel.Container()
        Me.lblSeriesTitle = New System.Windows.Forms.Label()
        Me.lblTitleTitle = New System.Windows.Forms.Label()
        Me.lblSeries = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.tipMgr = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblSeriesTitle
        '
        Me.lblSeriesTitle.AutoSize = True
        Me.lblSeriesTitle.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSeriesTitle.Location = New System.Drawing.Point(3, 0)
        Me.lblSeriesTitle.Name = "lblSeriesTitle"
        Me.lblSeriesTitle.Size = New System.Drawing.Size(58, 16)
        Me.lblSeriesTitle.TabIndex = 0
        Me.lblSeriesTitle.Text = "Series:"
        '
        'lblTitleTitle
        '
        Me.lblTitleTitle.AutoSize = True
        Me.lblTitleTitle.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitleTitle.Location = New System.Drawing.Point(3, 19)
        Me.lblTitleTitle.Name = "lblTitleTitle"
        Me.lblTitleTitle.Size = New System.Drawing.Size(44, 16)
        Me.lblTitleTitle.TabIndex = 1
        Me.lblTitleTitle.Text = "Title:"
        '
        'lblSeries
        '
        Me.lblSeries.AutoEllipsis = True
        Me.lblSeries.Location = New System.Drawing.Point(67, 2)
        Me.lblSeries.Name = "lblSeries"
        Me.lblSeries.Size = New System.Drawing.Size(540, 23)
        Me.lblSeries.TabIndex = 2
        Me.lblSeries.Text = "[series]"
        '
        'lblTitle
        '
        Me.lblTitle.AutoEllipsis = True
        Me.lblTitle.Location = New System.Drawing.Point(48, 21)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(559, 23)
        Me.lblTitle.TabIndex = 3
        Me.lblTitle.Text = "[title]"
        '
        'VideoTitlePanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblSeries)
        Me.Controls.Add(Me.lblTitleTitle)
        Me.Controls.Add(Me.lblSeriesTitle)
        Me.Name = "VideoTitlePanel"
        Me.Size = New System.Drawing.Size(610, 40)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblSeriesTitle As System.Windows.Forms.Label
    Private WithEvents lblTitleTitle As System.Windows.Forms.Label
    Private WithEvents lblSeries As System.Windows.Forms.Label
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Private WithEvents tipMgr As System.Windows.Forms.ToolTip

End Class
