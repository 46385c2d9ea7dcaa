' Orders CachedUserResult objects by UserName for sorting routines that take a non-generic
' IComparer.
Imports System.Collections

Friend Class UserComparer
    Implements IComparer

    Public Sub New()

    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim returnValue As Integer
        ' Case-sensitive comparison; anything other than CachedUserResult throws on the cast.
        returnValue = String.Compare(CType(x, CachedUserResult).UserName, CType(y, CachedUserResult).UserName, False)
        Return returnValue
    End Function
End Class
