' Tree node that carries a podcast channel's metadata through the IChannelInfo contract, so tree
' code can read channel fields straight from the node. Most properties pass straight through to
' private fields, while Description is an auto-property. CreateNodeFromDataRow builds a node from
' a loosely typed DataRow, reading the columns by name.
Imports ElvaRiaPackageUtil
Imports System.Data

Class PodcastChannelNode
    Inherits TreeNode
    Implements IChannelInfo

    Public Property ID() As Integer Implements IPodcastContent.ID
        Get
            Return _ChannelID
        End Get
        Set(ByVal value As Integer)
            _ChannelID = value
        End Set
    End Property

    Public Property Title() As String Implements IPodcastContent.Title
        Get
            Return _ChannelTitle
        End Get
        Set(ByVal value As String)
            _ChannelTitle = value
        End Set
    End Property

    Public Property URL() As String Implements IPodcastContent.URL
        Get
            Return _ChannelURL
        End Get
        Set(ByVal value As String)
            _ChannelURL = value
        End Set
    End Property

    Public Property CopyrightNotice() As String Implements IChannelInfo.CopyrightNotice
        Get
            Return _CopyrightNotice
        End Get
        Set(ByVal value As String)
            _CopyrightNotice = value
        End Set
    End Property

    ''' <summary>
    ''' This property is auto-implemented, so unlike the others it has no explicit backing field
    ''' below.
    ''' </summary>
    Public Property Description() As String Implements IPodcastContent.Description

    Public Property Publisher() As String Implements IChannelInfo.Publisher
        Get
            Return _Publisher
        End Get
        Set(ByVal value As String)
            _Publisher = value
        End Set
    End Property

    Public Shared Function CreateNodeFromDataRow(ByVal row As DataRow) As PodcastChannelNode
        Dim titleValue As String = Nothing
        Dim urlValue As String = Nothing
        Dim copyrightValue As String = Nothing
        Dim descriptionValue As String = Nothing
        Dim publisherValue As String = Nothing

        CvdbReader.TryToGetStringValue(row, "Title", titleValue)
        CvdbReader.TryToGetStringValue(row, "URL", urlValue)
        CvdbReader.TryToGetStringValue(row, "CopyrightNotice", copyrightValue)
        CvdbReader.TryToGetStringValue(row, "Description", descriptionValue)
        CvdbReader.TryToGetStringValue(row, "Publisher", publisherValue)

        ' The title value fills both the displayed Text and Title.
        Return New PodcastChannelNode() With {.Text = titleValue, .Title = titleValue, .URL = urlValue, .CopyrightNotice = copyrightValue, .Description = descriptionValue, .Publisher = publisherValue}
    End Function

    ''' <summary>
    ''' These are the backing fields, and the ID defaults to 0.
    ''' </summary>
    Private _ChannelID As Integer
    Private _ChannelTitle As String
    Private _ChannelURL As String
    Private _CopyrightNotice As String
    Private _Publisher As String

End Class
