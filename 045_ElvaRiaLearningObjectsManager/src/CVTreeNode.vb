''' <summary>
''' A node of the manager's trees: a category (CVNodeType.CVCategory) or a learning object
''' (CVNodeType.CVObject), shown by its name.
''' </summary>
Public Class CVTreeNode
    Inherits TreeNode

    Private ReadOnly nodeType As CVNodeType
    Private ReadOnly cvCat As CVCategory
    Private ReadOnly cvObj As ObjectItem

    Public Sub New(ByVal category As CVCategory)
        MyBase.New(category.CategoryName)
        Me.nodeType = CVNodeType.CVCategory
        Me.cvCat = category
    End Sub

    Public Sub New(ByVal obj As ObjectItem)
        MyBase.New(obj.Name)
        Me.nodeType = CVNodeType.CVObject
        Me.cvObj = obj
    End Sub

    Public Function GetNodeType() As CVNodeType
        Return Me.nodeType
    End Function

    ''' <summary>
    ''' The category of a category node; Nothing for an object node.
    ''' </summary>
    Public ReadOnly Property CVCategory() As CVCategory
        Get
            Return Me.cvCat
        End Get
    End Property

    ''' <summary>
    ''' The learning object of an object node; Nothing for a category node.
    ''' </summary>
    Public ReadOnly Property CVObject() As ObjectItem
        Get
            Return Me.cvObj
        End Get
    End Property
End Class
