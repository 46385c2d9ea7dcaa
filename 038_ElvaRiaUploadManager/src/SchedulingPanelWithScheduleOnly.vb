''' <summary>
''' Created for using the scheduling panel without "Selected Channels".
''' </summary>
''' <remarks></remarks>
Friend Class SchedulingPanelWithScheduleOnly
    Inherits ContentPanel

    ''' <summary>
    ''' Hosts only the video sync schedule panel, under a divider.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
