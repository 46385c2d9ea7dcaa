''' <summary>
''' Exception the assertors throw when a check fails; its three constructors pass straight through
''' to Exception.
''' </summary>
Public Class AssertFailedException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
