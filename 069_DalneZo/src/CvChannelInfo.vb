''' <summary>
''' Holds channel metadata as auto-properties behind IChannelInfo, with no checks; the string
''' properties start as Nothing and ID as 0 until a caller assigns them.
''' </summary>
Class CvChannelInfo
    Implements IChannelInfo

    Public Property CopyrightNotice As String Implements IChannelInfo.CopyrightNotice
    Public Property Publisher As String Implements IChannelInfo.Publisher
    Public Property Description As String Implements IChannelInfo.Description
    Public Property ID As Integer Implements IChannelInfo.ID
    Public Property Title As String Implements IChannelInfo.Title
    Public Property URL As String Implements IChannelInfo.URL
End Class
