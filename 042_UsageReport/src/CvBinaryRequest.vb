''' <summary>
''' A request that carries the binary file it asked for; the ranking skips it while BinaryFile is
''' Nothing.
''' </summary>
Public Class CvBinaryRequest
    Inherits CvRequestContent
    Public Property BinaryFile As CvBinaryFileInfo = Nothing
End Class
