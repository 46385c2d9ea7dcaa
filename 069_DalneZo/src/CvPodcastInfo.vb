Imports System.IO

''' <summary>
''' Names and paths the Podcast Manager shares: the product name for message boxes, the user agent
''' of its feed and episode requests, and the folder (set by the PodcastChannelManager
''' constructors) and file of the channel list.
''' </summary>
Friend Class CvPodcastInfo

    Public Const Product As String = "ElvaRia Podcast Manager"
    Public Const HttpUserAgentString As String = "ElvaRia Podcast Manager"
    Private Const PcmFileName As String = "PodcastChannels.xml"

    Public Shared Property PcmDirPath() As String

    Public Shared ReadOnly Property PcmFilePath() As String
        Get
            Return Path.Combine(PcmDirPath, PcmFileName)
        End Get
    End Property
End Class
