''' <summary>
''' Tree node that carries an LDAP group's distinguished name and common name alongside its display
''' text, set and read through paired get and set methods.
''' </summary>
Public Class LDAPGroupNode
    Inherits System.Windows.Forms.TreeNode
    Private distinguishedName As String
    Private commonName As String
    Public Sub setDN(ByVal dn As String)
        distinguishedName = dn
    End Sub
    Public Function getDN() As String
        Return distinguishedName
    End Function

    Public Sub setCommonName(ByVal commonName As String)
        Me.commonName = commonName
    End Sub
    Public Function getCommonName() As String
        Return commonName
    End Function

End Class
