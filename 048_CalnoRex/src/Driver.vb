Imports System.Windows.Forms

Public Class Driver

    ' The main entry point for the application.
    <STAThread()> _
    Public Shared Sub Main(ByVal args As String())
        ' Visual styles only apply to controls created after this call, so it must run before the
        ' form is built.
        Application.EnableVisualStyles()
        Application.Run(New AccessManagerForm())
    End Sub

End Class
