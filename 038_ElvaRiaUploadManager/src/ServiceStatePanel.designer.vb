Imports XPTable.Models

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServiceStatePanel
    Inherits ElvaRia.Upload.Manager.ContentPanel

    'Control overrides dispose to clean up the component list.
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

    Private WithEvents lblMessage As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.colVideoID = New XPTable.Models.NumberColumn()
        Me.colVideoTitle = New XPTable.Models.TextColumn()
        Me.colVideoStatus = New XPTable.Models.TextColumn()
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMessage.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.Location = New System.Drawing.Point(0, 0)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(791, 32)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "Connecting to ElvaRia Online Upload Service (local)..."
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ServiceStatePanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.lblMessage)
        Me.Name = "ServiceStatePanel"
        Me.Size = New System.Drawing.Size(791, 32)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents colVideoID As XPTable.Models.NumberColumn
    Private WithEvents colVideoTitle As XPTable.Models.TextColumn
    Private WithEvents colVideoStatus As XPTable.Models.TextColumn
End Class
