''' <summary>
''' Tree node for a resource attached to a video, storing the resource's ID, its title and its
''' parent video's ID as strings, with the title used as the displayed text.
''' </summary>
Public Class LibraryObjectResourceNode
    Inherits LibraryObjectPermissionNode

#Region "Fields"

    Private _ResourceID As String
    Private _ResourceTitle As String
    Private _ParentVideoID As String

#End Region

#Region "Publics"

    Public Property ResourceID() As String
        Get
            Return _ResourceID
        End Get
        Set(ByVal value As String)
            _ResourceID = value
        End Set
    End Property

    Public Property ResourceTitle() As String
        Get
            Return _ResourceTitle
        End Get
        Set(ByVal value As String)
            _ResourceTitle = value
        End Set
    End Property

    Public Property ParentVideoID() As String
        Get
            Return _ParentVideoID
        End Get
        Set(ByVal value As String)
            _ParentVideoID = value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The resource and parent video IDs arrive as integers and are stored via CStr, e.g. 5 becomes
    ''' "5"; Text takes the title only at construction.
    ''' </summary>
    Public Sub New(ByVal resourceID As Integer, ByVal resourceTitle As String, ByVal parentVideoID As Integer, ByVal permissionValue As Integer)
        Me.Text = resourceTitle
        Me.ResourceID = CStr(resourceID)
        Me.ResourceTitle = resourceTitle
        Me.ParentVideoID = CStr(parentVideoID)
        Me.PermissionValue = CStr(permissionValue)
    End Sub

#End Region

End Class
