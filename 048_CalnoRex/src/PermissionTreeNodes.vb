' Tree node types for the permission trees. AssignedLDAPGroupNode carries an LDAP distinguished
' name, shown as its text, and an integer ID. CategoryNode adds a category ID and title to the
' permission value it inherits from LibraryObjectPermissionNode.
#Region "Permission Tree Nodes"

Public Class AssignedLDAPGroupNode
    Inherits System.Windows.Forms.TreeNode
    Private distinguishedName As String
    Private ID As Integer
    Sub New(ByVal dn As String)
        Me.distinguishedName = dn
        Me.Text = dn
    End Sub

    Sub setID(ByVal id As Integer)
        Me.ID = id
    End Sub
    Function getID() As Integer
        Return ID
    End Function
    Function getDN() As String
        Return distinguishedName
    End Function
    ''' <summary>
    ''' Changes only the stored name; the node's displayed Text keeps the value given to the
    ''' constructor.
    ''' </summary>
    Sub setDN(ByVal dn As String)
        distinguishedName = dn
    End Sub
End Class
#End Region

#Region "Category / Subgroup / Access "
Public Class CategoryNode
    Inherits LibraryObjectPermissionNode

    Private _CategoryID As Integer
    Public Property CategoryID() As Integer
        Get
            Return _CategoryID
        End Get
        Set(ByVal value As Integer)
            _CategoryID = value
        End Set
    End Property

    Private _CategoryTitle As String
    Public Property CategoryTitle() As String
        Get
            Return _CategoryTitle
        End Get
        Set(ByVal value As String)
            _CategoryTitle = value
        End Set
    End Property

    ''' <summary>
    ''' The title is used both as the visible Text and as CategoryTitle, and later changes to one do
    ''' not update the other.
    ''' </summary>
    Sub New( _
           ByVal newCategoryID As Integer, _
           ByVal newCategoryTitle As String, ByVal newPermissionValue As Integer _
           )
        MyBase.New()
        Me.Text = newCategoryTitle
        Me.CategoryID = newCategoryID
        Me.CategoryTitle = newCategoryTitle
        Me.PermissionValue = newPermissionValue

    End Sub
End Class
#End Region
