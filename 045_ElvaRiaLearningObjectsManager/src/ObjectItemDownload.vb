Imports System.IO

''' <summary>
''' A learning object queued for download and import into a library category.
''' </summary>
Public Class ObjectItemDownload
    Inherits ObjectItem

    Public Enum statusCode
        cvDownloadWaiting
        cvDownloading
        cvDownloadStopped
        cvWriteToStream
        cvDownloadComplete
        cvDownloadSaveToDatabase
        cvDownloadSuccess
        cvDownloadOffline
        cvNoFileError
        cvNoFilepermissions
        cvDownloadTimeOut
        cvDownloadNoData
        cvDownloadDatabaseError
        cvDownloadZipAttributesError
        cvXMLDatabaseError
        zalroNexError
    End Enum

    Public Property Status As statusCode = statusCode.cvDownloadWaiting
    Public Property DownloadAttempts As Integer

    Public Sub New(ByVal id As String, ByVal name As String, ByVal webAddressDetails As WebAddressDetails)
        Me.ID = id
        Me.Name = name
        Me.WebAddressDetails = webAddressDetails
    End Sub

    ''' <summary>
    ''' The status as the download list shows it.
    ''' </summary>
    Public ReadOnly Property StatusText() As String
        Get
            Select Case Me.Status
                Case statusCode.cvDownloadWaiting : Return "Waiting"
                Case statusCode.cvDownloading : Return "Connecting"
                Case statusCode.cvDownloadStopped : Return "Stopped"
                Case statusCode.cvWriteToStream : Return "Downloading"
                Case statusCode.cvDownloadComplete : Return "Downloaded"
                Case statusCode.cvDownloadSaveToDatabase : Return "Importing"
                Case statusCode.cvDownloadSuccess : Return "Completed"
                Case statusCode.cvDownloadOffline : Return "Offline"
                Case statusCode.cvNoFileError : Return "File not found"
                Case statusCode.cvNoFilepermissions : Return "No permission"
                Case statusCode.cvDownloadTimeOut : Return "Timed out"
                Case statusCode.cvDownloadNoData : Return "Incomplete download"
                Case statusCode.cvDownloadDatabaseError : Return "Error importing"
                Case statusCode.cvDownloadZipAttributesError : Return "Corrupt zip"
                Case statusCode.cvXMLDatabaseError : Return "Error updating database"
                Case Else : Return "Proxy server error"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Keeps the status and the number of attempts as &lt;ID&gt;.status in StatusDirectory.
    ''' </summary>
    Public Sub SaveStatus()
        Try
            File.WriteAllText(Path.Combine(Me.StatusDirectory, Me.ID & ".status"), Me.Status.ToString() & "|" & Me.DownloadAttempts)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub
End Class
