Public Class PreviewPanel
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.SetStyle(ControlStyles.DoubleBuffer Or _
                    ControlStyles.Opaque Or _
                    ControlStyles.SupportsTransparentBackColor Or _
                    ControlStyles.UserPaint, True)

    End Sub

    ''' <summary>
    ''' Adds AllPaintingInWmPaint to the constructor's styles, then paints any invalidated area
    ''' immediately.
    ''' </summary>
    Public Overloads Sub ChangeStyle()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.Update()
    End Sub
End Class
