Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' XmlTextWriter that leaves out the xmlns:xsi and xmlns:xsd declarations XmlSerializer adds to the root, so the
''' written .isml (SMIL) file carries only the SMIL namespace.
''' </summary>
Public Class CVXmlTextWriter
    Inherits XmlTextWriter

    Private _skipAttribute As Boolean = False

    Public Sub New(ByVal w As Stream, ByVal encoding As Encoding)
        MyBase.New(w, encoding)
    End Sub

    Public Overrides Sub WriteStartAttribute(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
        If prefix = "xmlns" AndAlso (localName = "xsi" OrElse localName = "xsd") Then
            _skipAttribute = True
            Return
        End If
        MyBase.WriteStartAttribute(prefix, localName, ns)
    End Sub

    Public Overrides Sub WriteString(ByVal text As String)
        If Not _skipAttribute Then MyBase.WriteString(text)
    End Sub

    Public Overrides Sub WriteEndAttribute()
        If _skipAttribute Then
            _skipAttribute = False
            Return
        End If
        MyBase.WriteEndAttribute()
    End Sub
End Class
