Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components.Controller.Database

Partial Friend Class CvState

    ''' <summary>
    ''' Reads the library server's paths (database, binary data, local cache) and whether the
    ''' library and online services are installed (their executables sit in the server's folder).
    ''' </summary>
    Private Sub InitializeParameters()
        Using net As New CvNetEx()
            Me.DatabaseFilePath = net.GetLibraryServerDatabasePath()
            Me.BinaryDirPath = net.GetLibraryServerDataPath()
            Me.LocalCacheDirPath = net.GetLibraryServerLocalCachePath()
            If String.IsNullOrEmpty(Me.LocalCacheDirPath) Then
                Me.LocalCacheDirPath = Me.BinaryDirPath
            End If
            Dim exeDir As String = net.GetLibraryServerExecutableDirPath()
            Me.ElvaRiaLibraryServiceInstalled = Not String.IsNullOrEmpty(Me.DatabaseFilePath)
            Me.ElvaRiaOnlineServiceInstalled = Not String.IsNullOrEmpty(exeDir) AndAlso IO.Directory.Exists(exeDir)
        End Using
        Me.DefaultOnlineLocation = DataLocations.MP4_480
    End Sub

End Class
