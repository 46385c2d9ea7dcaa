Imports System.IO
Imports System.Net
Imports System.Threading
Imports ElvaRia.ChapterConcatenator
Imports ElvaRia.Data.Local
Imports ElvaRiaPackageUtil
Imports Microsoft.Win32
Imports Xunit

Namespace ChapterConcatenatorTests

    ''' <summary>The chapter concatenator's video list queries, on a library made in memory (Jet does not run here).</summary>
    Public Class VideoListTests

        Private Shared Function Library() As DirectLibraryDataSource
            Dim source As New DirectLibraryDataSource(Nothing)
            Dim ds = source.RawData
            For Each c In {New With {.Id = 1, .Parent = 0}, New With {.Id = 2, .Parent = 1}}
                Dim row = ds.CV_Categories.NewCV_CategoriesRow()
                row.ID = c.Id : row.ParentID = c.Parent : row.CategoryTitle = "Category " & c.Id
                ds.CV_Categories.AddCV_CategoriesRow(row)
            Next
            For Each v In {New With {.Id = 10, .Cat = 1, .Type = 1}, New With {.Id = 11, .Cat = 2, .Type = 1}, New With {.Id = 12, .Cat = 2, .Type = 3}}
                Dim row = ds.CV_Videos.NewCV_VideosRow()
                row.ID = v.Id : row.CategoryID = v.Cat : row.ObjectTypeID = v.Type : row.VideoTitle = "Video " & v.Id
                ds.CV_Videos.AddCV_VideosRow(row)
            Next
            ds.AcceptChanges()
            Return source
        End Function

        <Fact>
        Public Sub CountsAndListsVideosByCategoryAndType()
            Using source = Library()
                Dim categories = source.GetLibraryCategoryList(Of CvCategory)()
                Assert.Equal(2, source.GetRecordCount(categories, ClkPackage.ObjectType.Video))
                Assert.Equal(1, source.GetRecordCount(categories, ClkPackage.ObjectType.Audio))
                Assert.Equal({2}, LibraryDataSourceQueryExtension.GetChildCategories(source, categories, 1).Select(Function(c) c.ID))
                Assert.Equal({11}, LibraryDataSourceQueryExtension.GetRecordList(source, 2, ClkPackage.ObjectType.Video).Select(Function(r) r.ID))
            End Using
        End Sub
    End Class

    ''' <summary>Downloading the chapter files of a merge from 127.0.0.1.</summary>
    Public Class ChapterDownloadTests

        Private Shared Function Serve(port As Integer) As HttpListener
            Dim listener As New HttpListener()
            listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
            listener.Start()
            Dim t As New Thread(Sub()
                                    While listener.IsListening
                                        Try
                                            Dim ctx = listener.GetContext()
                                            If ctx.Request.Url.AbsolutePath.EndsWith(".mp4") Then
                                                Dim body = Text.Encoding.ASCII.GetBytes(ctx.Request.Url.AbsolutePath)
                                                ctx.Response.OutputStream.Write(body, 0, body.Length)
                                            Else
                                                ctx.Response.StatusCode = 404
                                            End If
                                            ctx.Response.Close()
                                        Catch
                                            Exit While
                                        End Try
                                    End While
                                End Sub) With {.IsBackground = True}
            t.Start()
            Return listener
        End Function

        Private Shared Function Run(links As List(Of String), folder As String) As Object
            Dim result As New Concurrent.BlockingCollection(Of Object)
            Dim downloader As New AsyncVideoDownloader(Nothing, Nothing, links, New List(Of Integer) From {1, 2}, Nothing, Nothing)
            AddHandler downloader.DownloadError, Sub(ex) result.Add(ex)
            AddHandler downloader.DownloadCompleted, Sub(item, pkg, paths, ids, form) result.Add(paths)
            downloader.StartDownloading(folder)
            Dim r As Object = Nothing
            Assert.True(result.TryTake(r, 20000), "the download did not end")
            Return r
        End Function

        <Fact>
        Public Sub DownloadsEveryChapterInOrderAndAMissingOneIsAnError()
            Dim folder = Path.Combine(Path.GetTempPath(), "cc037_" & Guid.NewGuid().ToString("N"))
            Dim listener = Serve(26137)
            Try
                Dim paths = Assert.IsType(Of List(Of String))(Run(New List(Of String) From {"http://127.0.0.1:26137/a/1.mp4", "http://127.0.0.1:26137/b/2.mp4"}, folder))
                Assert.Equal({"/a/1.mp4", "/b/2.mp4"}, paths.Select(Function(p) File.ReadAllText(p)))
                Assert.IsType(Of WebException)(Run(New List(Of String) From {"http://127.0.0.1:26137/a/1.mp4", "http://127.0.0.1:26137/missing"}, folder))
            Finally
                listener.Close()
                Try : Directory.Delete(folder, True) : Catch : End Try
            End Try
        End Sub
    End Class

    ''' <summary>The start-up check: only the library server (its database file is here) runs the program.</summary>
    <Collection("ElvaRia registry")>
    Public Class LibraryServerCheckTests

        <Fact>
        Public Sub NotALibraryServerWhenTheDatabaseFileIsMissing()
            Dim key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
            Dim old = key.GetValue("DatabasePath")
            Dim db = Path.Combine(Path.GetTempPath(), "cc037_" & Guid.NewGuid().ToString("N") & ".mdb")
            Try
                key.SetValue("DatabasePath", db)
                Assert.False(LibraryInfoReader.IsLibraryServer)
                File.WriteAllText(db, "")
                Assert.True(LibraryInfoReader.IsLibraryServer)
            Finally
                If old Is Nothing Then key.DeleteValue("DatabasePath", False) Else key.SetValue("DatabasePath", old)
                key.Close()
                File.Delete(db)
            End Try
        End Sub
    End Class
End Namespace
