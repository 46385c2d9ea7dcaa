' Pairs a user name with the directory search results found for it; the constructor sets both, and
' either can be replaced later through its property.
Imports System.DirectoryServices

Friend Class LdapUser

#Region "Fields"

    Private _UserName As String
    Private _UserResult As SearchResultCollection

#End Region

#Region "Public"

    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property

    Public Property UserResult() As SearchResultCollection
        Get
            Return _UserResult
        End Get
        Set(ByVal value As SearchResultCollection)
            _UserResult = value
        End Set
    End Property

#End Region

#Region "Constructeur"

    ''' <summary>
    ''' Stores the collection by reference without disposing it; releasing it stays with the code
    ''' that ran the search.
    ''' </summary>
    Public Sub New(ByVal username As String, ByVal userResult As SearchResultCollection)
        Me.UserName = username
        Me.UserResult = userResult
    End Sub

#End Region

End Class
