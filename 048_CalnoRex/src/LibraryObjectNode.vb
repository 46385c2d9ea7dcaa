''' <summary>
''' Tree node for a video in the library, storing its ID, title, object type ID and the ID of the
''' category it sits under, all as strings, with the title shown as the node's text.
''' </summary>
Public Class LibraryObjectNode
    Inherits LibraryObjectPermissionNode

#Region "Fields"

    Private _VideoID As String
    Private _VideoTitle As String
    Private _ObjectTypeID As String
    Private _ParentCategoryID As String

#End Region

#Region "Publics"

    Public Property VideoID() As String
        Get
            Return _VideoID
        End Get
        Set(ByVal value As String)
            _VideoID = value
        End Set
    End Property

    Public Property VideoTitle() As String
        Get
            Return _VideoTitle
        End Get
        Set(ByVal value As String)
            _VideoTitle = value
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

    Public Property ParentCategoryID() As String
        Get
            Return _ParentCategoryID
        End Get
        Set(ByVal value As String)
            _ParentCategoryID = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Integer IDs are turned into strings with CStr, e.g. parentCategoryID 7 becomes "7"; the
    ''' object type comes before the parent category and the permission comes last, so swapped
    ''' integers compile without complaint.
    ''' </summary>
    Public Sub New(ByVal videoID As Integer, ByVal videoTitle As String, ByVal objectTypeID As Integer, ByVal parentCategoryID As Integer, ByVal permissionValue As Integer)
        Me.Text = videoTitle
        Me.VideoID = CStr(videoID)
        Me.VideoTitle = videoTitle
        Me.ObjectTypeID = CStr(objectTypeID)
        Me.ParentCategoryID = CStr(parentCategoryID)
        Me.PermissionValue = CStr(permissionValue)
    End Sub

End Class
