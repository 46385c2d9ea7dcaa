''' <summary>
''' Shows one legend entry as a label paired with a picture box; both properties read and write
''' those controls directly and keep no value of their own.
''' </summary>
Friend Class FileUploadStatusLegend
    Inherits System.Windows.Forms.UserControl
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property LegnedName() As String
        Get
            Return lblLegendName.Text
        End Get
        Set(ByVal value As String)
            lblLegendName.Text = value
        End Set
    End Property

    Public Property LegendPicture() As Image
        Get
            Return Me.picLegend.Image
        End Get
        Set(ByVal value As Image)
            Me.picLegend.Image = value
        End Set
    End Property
End Class
