''' <summary>
''' A tree node that also carries category data through ICategoryInfo; the constructor copies the
''' title into Text, the node's displayed label, once, and PermissionValue stays 0 until assigned.
''' </summary>
Friend Class CvCategoryNode
    Inherits TreeNode
    Implements ICategoryInfo


    Public Property ID() As Integer Implements ICategoryInfo.ID
    Public Property Title() As String Implements ICategoryInfo.Title
    Public Property PermissionValue() As Integer Implements ICategoryInfo.PermissionValue

    Sub New(ByVal categoryID As Integer, ByVal categoryTitle As String)
        Title = categoryTitle
        ID = categoryID
        Text = categoryTitle
    End Sub


End Class
