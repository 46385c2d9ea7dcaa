' Resolves, once per process, where the library server keeps its database, its data files and the
' hosts.xml and profiles.xml configuration files, and exposes them as shared properties. The
' shared constructor fills the first three from CvNetEx and then computes the configuration
' folder. That folder comes from a registry value when the folder already holds both files;
' otherwise it is the registry path or the database's folder. Any configuration file still sitting
' beside the database is moved into that folder, or copied there if the move fails.
Imports ElvaRiaPackageUtil
Imports System.IO

Friend Class CvLibraryServerInfo

    Private Const HOST_CONFIGURATION_FILE_NAME As String = "hosts.xml"
    Private Const PROFILE_CONFIGURATION_FILE_NAME As String = "profiles.xml"

    Private Shared _IsLibraryServer As Boolean
    Private Shared _DatabaseFilePath As String
    Private Shared _BinaryDirPath As String
    Private Shared _ConfigurationDirPath As String

    Public Shared Property IsLibraryServer() As Boolean
        Get
            Return _IsLibraryServer
        End Get
        Set(ByVal value As Boolean)
            _IsLibraryServer = value

        End Set
    End Property

    Public Shared Property DatabaseFilePath() As String
        Get
            Return _DatabaseFilePath
        End Get
        Set(ByVal value As String)
            _DatabaseFilePath = value
        End Set
    End Property

    Public Shared Property BinaryDirPath() As String
        Get
            Return _BinaryDirPath
        End Get
        Set(ByVal value As String)
            _BinaryDirPath = value
        End Set
    End Property

    Public Shared Property ConfigurationDirPath() As String
        Get
            Return _ConfigurationDirPath
        End Get
        Set(ByVal value As String)
            _ConfigurationDirPath = value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on each read, so it follows any later change to ConfigurationDirPath; if that
    ''' directory is Nothing, Path.Combine throws.
    ''' </summary>
    Public Shared ReadOnly Property HostConfigurationFilePath() As String
        Get
            Return Path.Combine(ConfigurationDirPath, HOST_CONFIGURATION_FILE_NAME)
        End Get
    End Property

    Public Shared ReadOnly Property ProfileConfigurationFilePath() As String
        Get
            Return Path.Combine(ConfigurationDirPath, PROFILE_CONFIGURATION_FILE_NAME)
        End Get
    End Property

    Shared Sub New()
        'Shared constructor
        Using cvNet As New CvNetEx()
            IsLibraryServer = cvNet.IsLocalLibraryServer()
            DatabaseFilePath = cvNet.GetLibraryServerDatabasePath()
            BinaryDirPath = cvNet.GetLibraryServerDataPath()
        End Using

        ' Must come after DatabaseFilePath is assigned, because GetConfigurationDirPath builds its
        ' fallback and migration paths from the database file's directory.
        ConfigurationDirPath = GetConfigurationDirPath()
    End Sub

    Private Shared Function GetConfigurationDirPath() As String
        'First try to read from the registry
        Dim regAppPath As String = Nothing
        Dim hostsXmlPath As String = Nothing
        Dim profilesXmlPath As String = Nothing
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\ElvaRia\ElvaRia Library", False)
            Dim regAppPathObject As Object
            regAppPathObject = If(key IsNot Nothing, key.GetValue("LibraryServerAppPath"), Nothing)
            ' A missing key or value leaves regAppPath Nothing; a value such as C:\Lib\ is trimmed
            ' to C:\Lib and made absolute before the file names are appended.
            If (regAppPathObject IsNot Nothing AndAlso Not String.IsNullOrEmpty(regAppPathObject)) Then
                regAppPath = regAppPathObject.ToString().TrimEnd(Path.DirectorySeparatorChar)
                regAppPath = Path.GetFullPath(regAppPath)
                hostsXmlPath = Path.Combine(regAppPath, CalnoRex.CvLibraryServerInfo.HOST_CONFIGURATION_FILE_NAME)
                profilesXmlPath = Path.Combine(regAppPath, CalnoRex.CvLibraryServerInfo.PROFILE_CONFIGURATION_FILE_NAME)

                ' Returns early only for a folder that already holds both files; otherwise
                ' regAppPath keeps the registry folder and the migration below fills it.
                If (File.Exists(hostsXmlPath) AndAlso File.Exists(profilesXmlPath)) Then
                    Return regAppPath
                End If
            End If
        End Using

        If (String.IsNullOrEmpty(regAppPath)) Then
            'if the app path is not specified in the registry
            'use default folder, which should be the same directory of the current database file path
            regAppPath = Path.GetDirectoryName(DatabaseFilePath)
            hostsXmlPath = Path.Combine(regAppPath, CalnoRex.CvLibraryServerInfo.HOST_CONFIGURATION_FILE_NAME)
            profilesXmlPath = Path.Combine(regAppPath, CalnoRex.CvLibraryServerInfo.PROFILE_CONFIGURATION_FILE_NAME)
        End If

        ' Configuration files kept beside the database are the source for migration; when this
        ' equals regAppPath, the target already exists whenever the source does, so nothing moves.
        Dim oldAppPath As String = Path.GetDirectoryName(DatabaseFilePath)
        Dim oldHostsXmlPath As String = Path.Combine(oldAppPath, CalnoRex.CvLibraryServerInfo.HOST_CONFIGURATION_FILE_NAME)
        Dim oldProfilesXmlPath As String = Path.Combine(oldAppPath, CalnoRex.CvLibraryServerInfo.PROFILE_CONFIGURATION_FILE_NAME)

        ' Created here so the move or copy has a destination, even when no file ends up migrated.
        If (Not Directory.Exists(regAppPath)) Then
            Directory.CreateDirectory(regAppPath)
        End If

        ' If the move fails, for example because the source is locked or access is denied, the
        ' copy fallback leaves the original in place. A failed copy is ignored so startup
        ' continues without the file.
        Try
            If (Not File.Exists(hostsXmlPath) AndAlso File.Exists(oldHostsXmlPath)) Then
                File.Move(oldHostsXmlPath, hostsXmlPath)
            End If
        Catch ex As Exception
            Try
                If (Not File.Exists(hostsXmlPath) AndAlso File.Exists(oldHostsXmlPath)) Then
                    File.Copy(oldHostsXmlPath, hostsXmlPath)
                End If
            Catch

            End Try
        End Try

        ' Same move-then-copy migration for profiles.xml, carried out whether or not hosts.xml
        ' succeeded.
        Try
            If (Not File.Exists(profilesXmlPath) AndAlso File.Exists(oldProfilesXmlPath)) Then
                File.Move(oldProfilesXmlPath, profilesXmlPath)
            End If
        Catch ex As Exception
            Try
                If (Not File.Exists(profilesXmlPath) AndAlso File.Exists(oldProfilesXmlPath)) Then
                    File.Copy(oldProfilesXmlPath, profilesXmlPath)
                End If
            Catch

            End Try
        End Try
        ' Returned even when neither file could be found or migrated, so callers may get a folder
        ' with no configuration files in it.
        Return regAppPath
    End Function
End Class
