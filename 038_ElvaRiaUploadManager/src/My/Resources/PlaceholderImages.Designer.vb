' Blank placeholders for the image resources whose .resx files are missing (FileUploadStatusLegendImages,
' OptionSelectionPanelImages, ConversionResources).

Namespace My.Resources

    Friend Module PlaceholderImage
        Friend Function Blank(ByVal width As Integer, ByVal height As Integer) As System.Drawing.Bitmap
            Return New System.Drawing.Bitmap(width, height)
        End Function
    End Module

    Friend Class FileUploadStatusLegendImages
        Friend Shared ReadOnly Property all() As System.Drawing.Bitmap
            Get
                Return Blank(16, 16)
            End Get
        End Property
        Friend Shared ReadOnly Property none() As System.Drawing.Bitmap
            Get
                Return Blank(16, 16)
            End Get
        End Property
        Friend Shared ReadOnly Property some() As System.Drawing.Bitmap
            Get
                Return Blank(16, 16)
            End Get
        End Property
    End Class

    Friend Class OptionSelectionPanelImages
        Friend Shared ReadOnly Property summary_button() As System.Drawing.Bitmap
            Get
                Return Blank(120, 120)
            End Get
        End Property
        Friend Shared ReadOnly Property scheduling_button() As System.Drawing.Bitmap
            Get
                Return Blank(120, 120)
            End Get
        End Property
        Friend Shared ReadOnly Property queue_button() As System.Drawing.Bitmap
            Get
                Return Blank(120, 120)
            End Get
        End Property
    End Class

    Friend Class ConversionResources
        Friend Shared ReadOnly Property CriticalError_02() As System.Drawing.Bitmap
            Get
                Return Blank(16, 16)
            End Get
        End Property
    End Class

End Namespace
