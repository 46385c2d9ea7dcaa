Partial Class CVBasicLoadScreen
    Dim gl As ElvaRia.CvControls.GradientLabel
End Class
