''' <summary>
''' Identifies a requested binary file by ID and extension; the ranking maps this ID to a library
''' record.
''' </summary>
Public Class CvBinaryFileInfo
    Public Property ID As Integer
    Public Property Extension As String
End Class
