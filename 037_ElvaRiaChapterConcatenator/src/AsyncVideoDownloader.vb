Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Downloads the chapter files of one video, in chapter order, into a folder on a background thread, then
''' raises DownloadCompleted with the local paths (or DownloadError with the first failure).
''' </summary>
Public Class AsyncVideoDownloader
    Public Event DownloadError(ByVal item As CVVideoBinding, ByVal ex As Exception)
    Public Event DownloadCompleted(ByVal item As CVVideoBinding, ByVal pkg As ElvaRiaPackageUtil.ClkPackage, ByVal loadedFilePaths As List(Of String), ByVal chapterIds As List(Of Integer), ByVal progressForm As MainForm)

    Private ReadOnly _item As CVVideoBinding
    Private ReadOnly _pkg As ElvaRiaPackageUtil.ClkPackage
    Private ReadOnly _links As List(Of String)
    Private ReadOnly _chapterIds As List(Of Integer)
    Private ReadOnly _proxy As IWebProxy
    Private ReadOnly _form As MainForm

    Public Sub New(ByVal item As CVVideoBinding, ByVal pkg As ElvaRiaPackageUtil.ClkPackage, ByVal links As List(Of String), ByVal chapterIds As List(Of Integer), ByVal proxy As IWebProxy, ByVal form As MainForm)
        _item = item
        _pkg = pkg
        _links = links
        _chapterIds = chapterIds
        _proxy = proxy
        _form = form
    End Sub

    ''' <summary>
    ''' Starts the download and returns at once. File i is saved as "i_name" (name from the link's path).
    ''' </summary>
    Public Sub StartDownloading(ByVal folder As String)
        Dim t As New Thread(Sub() Download(folder)) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Download(ByVal folder As String)
        Dim paths As New List(Of String)
        Try
            Directory.CreateDirectory(folder)
            Using client As New WebClient()
                If _proxy IsNot Nothing Then client.Proxy = _proxy
                For i As Integer = 0 To _links.Count - 1
                    Dim uri As New Uri(_links(i))
                    Dim target As String = Path.Combine(folder, String.Format("{0}_{1}", i, Path.GetFileName(uri.LocalPath)))
                    client.DownloadFile(uri, target)
                    paths.Add(target)
                Next
            End Using
        Catch ex As Exception
            RaiseEvent DownloadError(_item, ex)
            Return
        End Try
        RaiseEvent DownloadCompleted(_item, _pkg, paths, _chapterIds, _form)
    End Sub
End Class
