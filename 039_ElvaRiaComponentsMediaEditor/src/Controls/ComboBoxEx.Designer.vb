Namespace Controls
    Partial Public Class ComboBoxEx

        Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
        Private Sub InitializeComponent()
            Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ComboBoxEx))
            Me.PictureBox1 = New System.Windows.Forms.PictureBox()
            '
            'PictureBox1
            '
            Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
            Me.PictureBox1.Location = New System.Drawing.Point(17, 17)
            Me.PictureBox1.Name = "PictureBox1"
            Me.PictureBox1.Size = New System.Drawing.Size(50, 50)
            Me.PictureBox1.TabIndex = 0
            Me.PictureBox1.TabStop = False
            '
            'ComboBoxEx
            '
            Me.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        End Sub

    End Class
End Namespace
