Imports System.IO

''' <summary>
''' The requests parsed from the Publisher Service request log, shared by the whole program.
''' </summary>
Friend Class CvRequestData

    Public Shared Property DetailRequest As New List(Of CvDetailRequest)
    Public Shared Property BinaryRequest As New List(Of CvBinaryRequest)
    Public Shared Property SearchRequest As New List(Of CvSearchRequest)

    ''' <summary>
    ''' Ticks of the log's last write when it was parsed; 0 or less when no log has been parsed.
    ''' </summary>
    Public Shared Property LastWriteTime As Long = 0
    Private Shared lastLength As Long = -1

    ''' <summary>
    ''' Parses the log again, into emptied lists, when it changed since the last parse.
    ''' </summary>
    Public Shared Sub Refresh()
        Dim logFile As New FileInfo(CvLibraryServerInfo.RequestLogFilePath)
        If Not logFile.Exists Then
            Throw New FileNotFoundException("The request log could not be found.", logFile.FullName)
        End If
        If LastWriteTime > 0 AndAlso logFile.LastWriteTimeUtc.Ticks = LastWriteTime AndAlso logFile.Length = lastLength Then Exit Sub

        DetailRequest.Clear()
        BinaryRequest.Clear()
        SearchRequest.Clear()
        LastWriteTime = logFile.LastWriteTimeUtc.Ticks
        lastLength = logFile.Length
        CvRequestDataParser.ParseRequest()
    End Sub
End Class
