''' <summary>
''' Plain holder for one LDAP host's settings: address, user name, password and excluded groups,
''' each stored as a string with no validation or parsing. ExcludeGroups is kept as a single string,
''' and this class does not split it into separate group names.
''' </summary>
Public Class LdapHostInfo
    Private _Address As String
    Private _UserName As String
    Private _Password As String
    Private _ExcludeGroups As String

    Public Property Address As String
        Get
            Return _Address
        End Get
        Set(value As String)
            _Address = value
        End Set
    End Property

    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    Public Property ExcludeGroups As String
        Get
            Return _ExcludeGroups
        End Get
        Set(value As String)
            _ExcludeGroups = value
        End Set
    End Property
End Class
