''' <summary>
''' A request for one record's details; RecordID stays zero until set.
''' </summary>
Public Class CvDetailRequest
    Inherits CvRequestContent
    Public Property RecordID As Integer = 0
End Class
