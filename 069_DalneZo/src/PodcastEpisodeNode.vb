''' <summary>
''' Tree node holding one episode's data behind the IEpisodeInfo contract, so tree code can treat
''' the node itself as the episode. Every property is a plain get/set over a private field with no
''' checks, so ID stays 0 and the rest stay Nothing until they are assigned. ChannelInfo links the
''' episode back to its channel and must be set by whoever builds the node. PublishedDate is stored
''' as a string, so no date parsing happens here, and the TreeNode Text shown in the tree must be
''' set separately.
''' </summary>
Class PodcastEpisodeNode
    Inherits TreeNode
    Implements IEpisodeInfo

    Public Property ChannelInfo() As IChannelInfo Implements IEpisodeInfo.ChannelInfo
        Get
            Return _ChannelInfo
        End Get
        Set(ByVal value As IChannelInfo)
            _ChannelInfo = value
        End Set
    End Property

    Public Property ID() As Integer Implements IPodcastContent.ID
        Get
            Return _EpisodeID
        End Get
        Set(ByVal value As Integer)
            _EpisodeID = value
        End Set
    End Property

    Public Property Title() As String Implements IPodcastContent.Title
        Get
            Return _EpisodeTitle
        End Get
        Set(ByVal value As String)
            _EpisodeTitle = value
        End Set
    End Property

    Public Property URL() As String Implements IPodcastContent.URL
        Get
            Return _EpisodeLink
        End Get
        Set(ByVal value As String)
            _EpisodeLink = value
        End Set
    End Property

    Public Property Description() As String Implements IPodcastContent.Description
        Get
            Return _EpisodeDescription
        End Get
        Set(ByVal value As String)
            _EpisodeDescription = value
        End Set
    End Property

    Public Property PublishedDate() As String Implements IEpisodeInfo.PublishedDate
        Get
            Return _PublishedDate
        End Get
        Set(ByVal value As String)
            _PublishedDate = value
        End Set
    End Property

    Private _ChannelInfo As IChannelInfo
    Private _EpisodeID As Integer
    Private _EpisodeTitle As String
    Private _EpisodeLink As String
    Private _EpisodeDescription As String
    Private _PublishedDate As String
End Class
