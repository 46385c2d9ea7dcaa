''' <summary>
''' Podcast content that also records its owning channel and its publication date as text.
''' </summary>
Interface IEpisodeInfo
    Inherits IPodcastContent

    Property ChannelInfo() As IChannelInfo
    Property PublishedDate() As String
End Interface
