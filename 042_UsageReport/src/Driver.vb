''' <summary>
''' Starts the application on an STA thread with visual styles and runs UsageReportForm until it
''' closes.
''' </summary>
Public Class Driver
    <STAThread()>
    Public Shared Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Application.Run(New UsageReportForm())
    End Sub
End Class
