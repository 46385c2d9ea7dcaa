''' <summary>
''' Inherits ContentPanel through the designer partial, which adds the notice label.
''' </summary>
Friend Class FileProcessingSummaryPanel

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
