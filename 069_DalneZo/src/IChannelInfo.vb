''' <summary>
''' Extends IPodcastContent with two read-write string properties that every implementer must
''' supply.
''' </summary>
Interface IChannelInfo
    Inherits IPodcastContent

    Property CopyrightNotice() As String
    Property Publisher() As String
End Interface
