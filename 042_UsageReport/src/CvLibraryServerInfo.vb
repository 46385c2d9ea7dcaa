Imports ElvaRiaPackageUtil

''' <summary>
''' Library server paths resolved once, when the class is first used: the database and data folder
''' from the library settings (CvNetEx), the Publisher Service request log from My.Settings.
''' </summary>
Friend Class CvLibraryServerInfo

    Public Shared Property DatabaseFilePath() As String
    Public Shared Property BinaryDataPath() As String
    Public Shared Property RequestLogFilePath() As String

    Shared Sub New()
        Using cvNet As New CvNetEx()
            DatabaseFilePath = cvNet.GetLibraryServerDatabasePath()
            BinaryDataPath = cvNet.GetLibraryServerDataPath()
        End Using
        RequestLogFilePath = My.Settings.RequestLogFilePath
    End Sub
End Class
