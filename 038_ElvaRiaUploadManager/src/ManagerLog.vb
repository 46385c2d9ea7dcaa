' Sets up manager logging: ManagerLog tags entries with the HomeManager category, and
' ManagerLogger writes HomeManagerLog files under Logs in the application base directory.
Imports ElvaRiaPackageUtil.Log

Public Class ManagerLog
    Inherits LoggerManager(Of ManagerLogger)
    Shared Sub New()
        CategoryName = "HomeManager"
    End Sub
End Class

Public Class ManagerLogger
    Inherits LoggerBase
    Sub New()
        DirectoryPath = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Logs\ElvaRia Online\Manager\")
        FilePrefix = "HomeManagerLog"
    End Sub
End Class
