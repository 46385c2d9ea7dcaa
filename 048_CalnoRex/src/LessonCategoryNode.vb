''' <summary>
''' Tree node for a lesson category, carrying its own ID, its parent's ID and its title alongside
''' the inherited permission value; the title doubles as the node's displayed text.
''' </summary>
Public Class LessonCategoryNode
    Inherits LibraryObjectPermissionNode

#Region "Fields"

    Private _CategoryID As Integer
    Private _ParentID As Integer
    Private _CategoryTitle As String

#End Region

#Region "Publics"

    Public Property CategoryID() As Integer
        Get
            Return _CategoryID
        End Get
        Set(ByVal value As Integer)
            _CategoryID = value
        End Set
    End Property

    Public Property ParentID() As Integer
        Get
            Return _ParentID
        End Get
        Set(ByVal value As Integer)
            _ParentID = value
        End Set
    End Property

    Public Property CategoryTitle() As String
        Get
            Return _CategoryTitle
        End Get
        Set(ByVal value As String)
            _CategoryTitle = value
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Text and CategoryTitle both get the title here, but later changes to CategoryTitle don't
    ''' update the displayed Text. The permission integer is kept as a string, e.g. 3 becomes "3".
    ''' </summary>
    Public Sub New(ByVal categoryID As Integer, ByVal parentID As Integer, ByVal categoryTitle As String, ByVal permissionValue As Integer)
        Me.Text = categoryTitle
        Me.CategoryID = categoryID
        Me.ParentID = parentID
        Me.CategoryTitle = categoryTitle
        Me.PermissionValue = CStr(permissionValue)
    End Sub

#End Region

End Class
