' Constructor builds the panel's designer-defined controls and adds no further setup.
Partial Class SchedulingPanel

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
