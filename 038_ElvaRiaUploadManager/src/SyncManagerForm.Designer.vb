<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class SyncManagerForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SyncManagerForm))
        Me.picTitle = New System.Windows.Forms.PictureBox()
        Me.pnlContentContainer = New ElvaRia.Upload.Manager.HiddenTabControl()
        CType(Me.picTitle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picTitle
        '
        Me.picTitle.BackColor = System.Drawing.Color.Transparent
        Me.picTitle.Location = New System.Drawing.Point(37, 37)
        Me.picTitle.Name = "picTitle"
        Me.picTitle.Size = New System.Drawing.Size(442, 32)
        Me.picTitle.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picTitle.TabIndex = 1
        Me.picTitle.TabStop = False
        '
        'pnlContentContainer
        '        
        Me.pnlContentContainer.Location = New System.Drawing.Point(37, 124)
        Me.pnlContentContainer.Name = "pnlContentContainer"
        Me.pnlContentContainer.SelectedIndex = 0
        Me.pnlContentContainer.Size = New System.Drawing.Size(791, 452)
        Me.pnlContentContainer.TabIndex = 2
        '        
        'SyncManagerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(864, 591)
        Me.Controls.Add(Me.pnlContentContainer)
        Me.Controls.Add(Me.picTitle)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "SyncManagerForm"
        Me.Text = "ElvaRia Online"
        CType(Me.picTitle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents picTitle As PictureBox
    Private WithEvents pnlContentContainer As HiddenTabControl

End Class
