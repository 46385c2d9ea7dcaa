''' <summary>
''' A request carrying a keyword search string, which is Nothing until set.
''' </summary>
Public Class CvSearchRequest
    Inherits CvRequestContent
    Public Property KeyWords As String = Nothing
End Class
