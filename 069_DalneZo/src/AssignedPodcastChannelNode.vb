''' <summary>
''' A channel node of the library tree: a channel already stored as a library record, with the
''' record's permission value.
''' </summary>
Class AssignedPodcastChannelNode
    Inherits PodcastChannelNode

    Public Property PermissionValue() As Integer
End Class
