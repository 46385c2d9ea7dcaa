''' <summary>
''' A video file made outside the library (the merged chapter), with what the library records of it.
''' </summary>
Public Class ExternalVideoFile
    Public Property FullFilePath As String
    Public Property VideoDuration As Integer
    Public Property FileExtension As String
    Public Property FileSize As Long
End Class
