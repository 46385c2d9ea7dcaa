' Event data holding an exception and an HTTP status code. Both are plain read-write properties
' backed by private fields, with no validation, so either can be left at its default.
Imports System.Net

Public Class ProxyEventArgs
    Inherits EventArgs

    Private _Exception As Exception
    Private _ConnectionStatus As HttpStatusCode

    Public Property Exception() As Exception
        Get
            Return _Exception
        End Get
        Set(ByVal value As Exception)
            _Exception = value
        End Set
    End Property

    Public Property ConnectionStatus() As HttpStatusCode
        Get
            Return _ConnectionStatus
        End Get
        Set(ByVal value As HttpStatusCode)
            _ConnectionStatus = value
        End Set
    End Property
End Class
