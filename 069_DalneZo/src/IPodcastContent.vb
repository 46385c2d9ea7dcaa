''' <summary>
''' What channels and episodes share: the library ID (0 until stored), title, feed or file URL and
''' description.
''' </summary>
Interface IPodcastContent
    Property ID() As Integer
    Property Title() As String
    Property URL() As String
    Property Description() As String
End Interface
