Partial Class PreviewPanel
    Inherits System.Windows.Forms.Panel

    'Overrides dispose to clean up component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Required method for Designer support - do not modify
    'the contents of this method with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Name = "PreviewPanel"
        Me.Size = New System.Drawing.Size(520, 296)

    End Sub
End Class
