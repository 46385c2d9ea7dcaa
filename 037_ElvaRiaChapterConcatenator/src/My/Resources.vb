Namespace My.Resources

    ''' <summary>
    ''' The program's images: blank placeholders (the original pictures are not part of the sources).
    ''' </summary>
    Friend Module Resources
        Private _exclamation As Global.System.Drawing.Bitmap
        Private _logo As Global.System.Drawing.Bitmap

        Friend ReadOnly Property Exclamation() As Global.System.Drawing.Bitmap
            Get
                If _exclamation Is Nothing Then _exclamation = New Global.System.Drawing.Bitmap(16, 16)
                Return _exclamation
            End Get
        End Property

        Friend ReadOnly Property logo() As Global.System.Drawing.Bitmap
            Get
                If _logo Is Nothing Then _logo = New Global.System.Drawing.Bitmap(200, 50)
                Return _logo
            End Get
        End Property
    End Module
End Namespace
