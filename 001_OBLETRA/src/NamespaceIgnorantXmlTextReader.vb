Imports System.IO
Imports System.Xml

Public Class NamespaceIgnorantXmlTextReader
    Inherits XmlTextReader

    Public Sub New(ByVal reader As Stream)
        MyBase.New(reader)
    End Sub

    Public Overrides ReadOnly Property NamespaceURI() As String
        Get
            Return ""
        End Get
    End Property
End Class
