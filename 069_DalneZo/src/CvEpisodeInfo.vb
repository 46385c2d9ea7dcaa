''' <summary>
''' Holds one episode's metadata behind IEpisodeInfo, linking to its channel through the ChannelInfo
''' reference; PublishedDate is stored as plain text, never parsed into a date.
''' </summary>
Class CvEpisodeInfo
    Implements IEpisodeInfo

    Public Property ChannelInfo As IChannelInfo Implements IEpisodeInfo.ChannelInfo
    Public Property Description As String Implements IEpisodeInfo.Description
    Public Property ID As Integer Implements IEpisodeInfo.ID
    Public Property PublishedDate As String Implements IEpisodeInfo.PublishedDate
    Public Property Title As String Implements IEpisodeInfo.Title
    Public Property URL As String Implements IEpisodeInfo.URL
End Class
