''' <summary>
''' An episode node of the library tree: an episode already stored in the library, with its
''' permission value.
''' </summary>
Class AssignedPodcastEpisodeNode
    Inherits PodcastEpisodeNode

    Public Property PermissionValue() As Integer
End Class
