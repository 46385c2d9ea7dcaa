' Sets a category name on the shared logger manager, and defines a logger whose directory is under
' the application's Logs folder with a fixed file prefix.
Imports ElvaRiaPackageUtil.Log

Public Class CvLog : Inherits LoggerManager(Of CvLogger)
    Shared Sub New()
        CategoryName = "BackupUtility"
    End Sub
End Class

Public Class CvLogger : Inherits LoggerBase
    Public Sub New()
        MyBase.New()
        DirectoryPath = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Logs\ElvaRia Backup Utility\")
        FilePrefix = "SelvoRa"
    End Sub
End Class
