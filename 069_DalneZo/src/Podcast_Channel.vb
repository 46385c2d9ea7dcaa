''' <summary>
''' Two tree node types that carry data along with their label: ChannelNode keeps a channel's title
''' and link, and PodcastNode keeps an item's title, file size, link and channel URL. Each
''' constructor copies its arguments into public fields and sets the node's Text to the title, so
''' the tree shows only titles while the other values stay on the node.
''' </summary>
Friend Class ChannelNode
    Inherits TreeNode
    Public channelTitle As String
    Public channelLink As String

    Public Sub New(channelTitle As String, channelLink As String)
        Me.channelTitle = channelTitle
        Me.channelLink = channelLink
        Me.Text = channelTitle
    End Sub

End Class
Friend Class PodcastNode
    Inherits TreeNode
    Public podcastTitle As String
    Public podcastFileSize As Double
    Public podcastLink As String
    Public podcastChannelURL As String

    Public Sub New(podcastTitle As String, podcastFileSize As Double, podcastLink As String, podcastChannelURL As String)
        Me.podcastTitle = podcastTitle
        Me.podcastFileSize = podcastFileSize
        Me.podcastLink = podcastLink
        Me.podcastChannelURL = podcastChannelURL

        Me.Text = podcastTitle
    End Sub
End Class
