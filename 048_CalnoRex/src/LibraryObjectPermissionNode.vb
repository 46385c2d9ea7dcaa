''' <summary>
''' Base tree node that adds a string permission value shared by all library node types.
''' </summary>
Public Class LibraryObjectPermissionNode
    Inherits TreeNode

#Region "Fields"

    Private _PermissionValue As String

#End Region

#Region "Publics"

    Public Property PermissionValue() As String
        Get
            Return _PermissionValue
        End Get
        Set(ByVal value As String)
            _PermissionValue = value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
        ' Defaults to "0" until a subclass constructor assigns its own value.
        Me.PermissionValue = CStr(0)
    End Sub

#End Region

End Class
