''' <summary>
''' Tree node for a chapter inside a video, recording its own ID, its parent video's ID, its title
''' and an object type ID; the title is also the displayed text.
''' </summary>
Public Class LibraryObjectChapterNode
    Inherits LibraryObjectPermissionNode

#Region "Fields"

    Private _ParentVideoID As String
    Private _ChapterID As String
    Private _ChapterTitle As String
    Private _ObjectTypeID As String

#End Region

#Region "Publics"

    Public Property ParentVideoID() As String
        Get
            Return _ParentVideoID
        End Get
        Set(ByVal value As String)
            _ParentVideoID = value
        End Set
    End Property

    Public Property ChapterID() As String
        Get
            Return _ChapterID
        End Get
        Set(ByVal value As String)
            _ChapterID = value
        End Set
    End Property

    Public Property ChapterTitle() As String
        Get
            Return _ChapterTitle
        End Get
        Set(ByVal value As String)
            _ChapterTitle = value
        End Set
    End Property

    Public Property ObjectTypeID() As String
        Get
            Return _ObjectTypeID
        End Get
        Set(ByVal value As String)
            _ObjectTypeID = value
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Every integer argument is converted with CStr, so the stored IDs are strings, e.g. chapterID
    ''' 12 becomes "12", and comparisons must be done on strings. Here the permission comes before
    ''' the object type, the reverse of the video node's constructor.
    ''' </summary>
    Public Sub New(ByVal chapterID As Integer, ByVal chapterTitle As String, ByVal parentVideoID As Integer, ByVal permissionValue As Integer, ByVal objectTypeID As Integer)
        Me.Text = chapterTitle
        Me.ParentVideoID = CStr(parentVideoID)
        Me.ChapterID = CStr(chapterID)
        Me.ChapterTitle = chapterTitle
        Me.ObjectTypeID = CStr(objectTypeID)
        Me.PermissionValue = CStr(permissionValue)
    End Sub

#End Region

End Class
