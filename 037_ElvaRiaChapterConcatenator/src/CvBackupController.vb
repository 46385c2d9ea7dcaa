Imports ElvaRia.Data.Local

''' <summary>
''' Holds the backup monitor of the main form: the form and the library data source it watches.
''' </summary>
Public Class CvBackupController
    Public Property Monitor As MainForm
    Public Property DataSource As DirectLibraryDataSource

    Public Sub SetMonitor(ByVal form As MainForm, ByVal ds As DirectLibraryDataSource)
        Monitor = form
        DataSource = ds
    End Sub
End Class

''' <summary>
''' The program's one backup controller.
''' </summary>
Public Module [Module]
    Public _controller As CvBackupController
End Module
