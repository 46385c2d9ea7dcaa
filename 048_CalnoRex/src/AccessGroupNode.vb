''' <summary>
''' A tree node for an access group, which shows the group name as its label and carries a numeric
''' ID and an access value.
''' </summary>
Friend Class AccessGroupNode
    Inherits System.Windows.Forms.TreeNode
    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property
    Private m_ID As Integer
    Public Property AccessValue() As Integer
        Get
            Return m_AccessValue
        End Get
        Set(ByVal value As Integer)
            m_AccessValue = value
        End Set
    End Property
    Private m_AccessValue As Integer
    ''' <summary>
    ''' AccessValue is not set here, so it stays 0 until a caller assigns it.
    ''' </summary>
    Sub New(ByVal id As Integer, ByVal groupName As String)
        MyBase.New()
        Me.Text = groupName
        Me.ID = id
    End Sub
End Class
