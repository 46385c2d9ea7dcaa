Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

Namespace DalneZoTests

    ''' <summary>
    ''' A podcast site on 127.0.0.1: its feed and episode files, answered from what the test puts in Files
    ''' (path, body and whether a Content-Length goes with it); it counts the requests for each path and
    ''' holds the answer to a path in Delays for that many milliseconds.
    ''' </summary>
    Public NotInheritable Class FeedServer
        Implements IDisposable

        Public ReadOnly Files As New Dictionary(Of String, Tuple(Of Byte(), Boolean))
        Public ReadOnly Hits As New Dictionary(Of String, Integer)
        Public ReadOnly Delays As New Dictionary(Of String, Integer)
        Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)

        Public Sub New()
            _listener.Start()
            Dim accept As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
            accept.Start()
        End Sub

        Public Function Url(path As String) As String
            Return "http://127.0.0.1:" & CType(_listener.LocalEndpoint, IPEndPoint).Port & path
        End Function

        Public Sub Put(path As String, body As String, Optional withLength As Boolean = True)
            SyncLock Files
                Files(path) = Tuple.Create(Encoding.UTF8.GetBytes(body), withLength)
            End SyncLock
        End Sub

        Public Function HitCount(path As String) As Integer
            SyncLock Files
                Return If(Hits.ContainsKey(path), Hits(path), 0)
            End SyncLock
        End Function

        Private Sub AcceptLoop()
            Try
                While True
                    Dim client = _listener.AcceptTcpClient()
                    ThreadPool.QueueUserWorkItem(Sub() Serve(client))
                End While
            Catch
            End Try
        End Sub

        Private Sub Serve(client As TcpClient)
            Using client
                Try
                    Dim stream = client.GetStream()
                    Dim head As New StringBuilder()
                    Dim b As Integer
                    While Not head.ToString().EndsWith(vbCrLf & vbCrLf)
                        b = stream.ReadByte()
                        If b < 0 Then Return
                        head.Append(ChrW(b))
                    End While
                    Dim path = head.ToString().Split(" "c)(1)
                    Dim file As Tuple(Of Byte(), Boolean) = Nothing
                    Dim delay As Integer
                    SyncLock Files
                        Hits(path) = If(Hits.ContainsKey(path), Hits(path), 0) + 1
                        Files.TryGetValue(path, file)
                        Delays.TryGetValue(path, delay)
                    End SyncLock
                    Thread.Sleep(delay)
                    Dim answer = If(file Is Nothing, New Byte() {}, file.Item1)
                    Dim header = If(file Is Nothing, "HTTP/1.1 404 Not Found", "HTTP/1.1 200 OK") & vbCrLf & "Connection: close" & vbCrLf &
                                 If(file Is Nothing OrElse file.Item2, "Content-Length: " & answer.Length & vbCrLf, "") & vbCrLf
                    Dim headBytes = Encoding.ASCII.GetBytes(header)
                    stream.Write(headBytes, 0, headBytes.Length)
                    stream.Write(answer, 0, answer.Length)
                    stream.Flush()
                Catch
                End Try
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Stop()
        End Sub

        ''' <summary>An RSS 2.0 feed: title, link, description, an itunes:author and the given items.</summary>
        Public Shared Function Rss(title As String, ParamArray items() As String) As String
            Return "<?xml version=""1.0""?><rss version=""2.0"" xmlns:itunes=""http://www.itunes.com/dtds/podcast-1.0.dtd""><channel>" &
                   "<title>" & title & "</title><link>http://school.example/</link><description>School news</description>" &
                   "<itunes:author>School Radio</itunes:author>" & String.Concat(items) & "</channel></rss>"
        End Function

        Public Shared Function Item(title As String, pubDate As String, enclosure As String, Optional length As String = Nothing) As String
            Return "<item><title>" & title & "</title><description>About " & title & "</description><pubDate>" & pubDate & "</pubDate>" &
                   If(enclosure Is Nothing, "", "<enclosure url=""" & enclosure & """" & If(length Is Nothing, "", " length=""" & length & """") & " type=""audio/mpeg"" />") & "</item>"
        End Function
    End Class

    ''' <summary>
    ''' One Podcast Manager setting: a temp library, audio, cache and channel-list folder, the ElvaRia Library
    ''' registry key (no library proxy), a running feed site with one channel, and answers to the message
    ''' boxes that the Jet steps raise on Mono.
    ''' </summary>
    Public NotInheritable Class PodcastScope
        Implements IDisposable

        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "dalnezo_" & Guid.NewGuid().ToString("N"))
        Public ReadOnly Site As New FeedServer()
        Public ReadOnly Boxes As New ElvaRia.VisualBasic.Tests.SelvoRaTests.MessageBoxAnswerer()
        Private ReadOnly _registry As New ElvaRia.VisualBasic.Tests.ZalroNexTests.RegistryScope()

        Public Sub New()
            For Each folder In {CacheDir, DataDir}
                Directory.CreateDirectory(folder)
            Next
            File.WriteAllText(DatabaseFile, "")
            Site.Put("/ep1.mp3", New String("a"c, 3000))
            Site.Put("/ep4.mp3", New String("b"c, 1000), withLength:=False)
            Site.Put("/feed.xml", FeedServer.Rss("School Radio",
                FeedServer.Item("Ep1", "Tue, 05 Oct 2010 12:00:00 GMT", Site.Url("/ep1.mp3"), "3000"),
                FeedServer.Item("Ep2", "Wed, 06 Oct 2010 12:00:00 GMT", Site.Url("/ep2.wmv"), "500"),
                FeedServer.Item("Ep3", "Thu, 07 Oct 2010 12:00:00 GMT", Nothing),
                FeedServer.Item("Ep4", "Fri, 08 Oct 2010 12:00:00 GMT", Site.Url("/ep4.mp3"))))
        End Sub

        Public ReadOnly Property CacheDir As String
            Get
                Return Path.Combine(Root, "PodcastCache")
            End Get
        End Property

        Public ReadOnly Property DataDir As String
            Get
                Return Path.Combine(Root, "Data")
            End Get
        End Property

        Public ReadOnly Property DatabaseFile As String
            Get
                Return Path.Combine(Root, "CVDB.mdb")
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Boxes.Dispose()
            Site.Dispose()
            _registry.Dispose()
            Try
                Directory.Delete(Root, True)
            Catch
            End Try
        End Sub
    End Class

End Namespace
