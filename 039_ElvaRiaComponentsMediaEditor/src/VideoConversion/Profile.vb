Imports CaptureAndConvert

Namespace VideoConversion

    ''' <summary>
    ''' The default Windows Media profile of <see cref="WMFBuilder"/>: the WMV profile that the
    ''' server's conversion profile (ProfileManager.Configuration.ServerProfile) stands for, as a
    ''' .prx document.
    ''' </summary>
    Public Class Profile
        Private _wmProfile As WMVProfiles = WMVProfiles.WMVProfile_MBR_VC1_1_Mbps

        ''' <summary>
        ''' Reads the server profile now, on the calling thread. Profiles other than 200 and 300
        ''' give the 1 Mbps profile.
        ''' </summary>
        Public Sub SyncLoad()
            Select Case ProfileManager.Configuration.ServerProfile
                Case ProfileManager.Profiles.Profile200
                    _wmProfile = WMVProfiles.WMVProfile_MBR_VC1_750_Kbps
                Case ProfileManager.Profiles.Profile300
                    _wmProfile = WMVProfiles.WMVProfile_MBR_VC1_300_Kbps
                Case Else
                    _wmProfile = WMVProfiles.WMVProfile_MBR_VC1_1_Mbps
            End Select
        End Sub

        ''' <summary>
        ''' The .prx document (UTF-16, as Windows Media writes it).
        ''' </summary>
        Public Function GetProfileBytes() As Byte()
            Return System.Text.Encoding.Unicode.GetBytes(String.Format("<profile version=""589824"" storageformat=""1"" name=""{0}"" description=""""/>", _wmProfile))
        End Function
    End Class

End Namespace
