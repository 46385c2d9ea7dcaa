Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports ElvaRia.ChapterConcatenator
Imports ElvaRia.Data.Local
Imports ElvaRia.Stubs.LicenseServices
Imports ElvaRia.Stubs.Online
Imports ElvaRiaPackageUtil
Imports HttpProxy
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports Xunit

Namespace ChapterConcatenatorTests

    ''' <summary>
    ''' Runs the program's MainForm on its own STA thread (the form names the thread it is built on), answers the
    ''' message boxes it shows, and keeps the texts of those boxes and of its status line.
    ''' </summary>
    Friend NotInheritable Class FormRun
        Public ReadOnly Boxes As New List(Of String)
        Public ReadOnly Messages As New List(Of String)
        Public Form As MainForm

        Public Const LibraryKey As String = "SOFTWARE\ElvaRia\ElvaRia Library"

        ''' <summary>The webplayer API stand-in on 127.0.0.1; the client factory reads its address once, before the first form.</summary>
        Public Shared ReadOnly Online As New OnlineStandIn(New OnlineData(), 28037)

        Shared Sub New()
            ElvaRia.Library.Api.Client.Properties.Settings.Default("WebplayerApiServiceHostUri") = Online.BaseUri
        End Sub

        Public Shared Function Run(work As Action(Of FormRun), Optional answer As DialogResult = DialogResult.OK) As FormRun
            Dim r As New FormRun()
            Dim failure As Exception = Nothing
            Dim t As New Thread(Sub()
                                    Try
                                        Using form As New MainForm(), timer As New System.Windows.Forms.Timer() With {.Interval = 100}
                                            r.Form = form
                                            AddHandler form.lblMessageValue.TextChanged, Sub() r.Messages.Add(form.lblMessageValue.Text)
                                            AddHandler timer.Tick, Sub()
                                                                       For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                                                           Dim text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                                                           r.Boxes.Add(If(text Is Nothing, box.Text, CStr(text.GetValue(box))))
                                                                           box.DialogResult = answer
                                                                       Next
                                                                   End Sub
                                            timer.Start()
                                            work(r)
                                        End Using
                                    Catch ex As Exception
                                        failure = ex
                                    Finally
                                        ' One form a process: each run here stands for a fresh start of the program (its
                                        ' service key and its splash window, which lives on the thread of the first form).
                                        LibraryServiceProviders.RemoveServiceProvider(LibraryServiceProviders.LIBRARY_COMPONENT_SERVICE_PROVIDER_KEY)
                                        GetType(OBLETRA.Utility.CV247SpashForm).GetField("_instance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
                                    End Try
                                End Sub)
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            Assert.True(t.Join(180000), "the form's work did not end")
            If failure IsNot Nothing Then Throw New Exception("failed on the form's thread", failure)
            Return r
        End Function

        ''' <summary>Calls one of the form's private steps.</summary>
        Public Function [Call](name As String, ParamArray args() As Object) As Object
            Return GetType(MainForm).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, args)
        End Function

        ''' <summary>Pumps the form's messages until the condition holds (work on other threads reports through them).</summary>
        Public Sub WaitFor(condition As Func(Of Boolean))
            Dim until = DateTime.Now.AddSeconds(90)
            While Not condition() AndAlso DateTime.Now < until
                Application.DoEvents()
                Thread.Sleep(50)
            End While
        End Sub

        Public Function Source() As DirectLibraryDataSource
            Return CType(Form.GetService(GetType(DirectLibraryDataSource)), DirectLibraryDataSource)
        End Function

        ''' <summary>The form's library, filled in memory: video 10 with the given chapters (id, extension, file status, checksum).</summary>
        Public Function Library(locationRef As Long, ParamArray chapters As Object()()) As CVVideoBinding
            Dim ds = Source().RawData
            Dim cat = ds.CV_Categories.NewCV_CategoriesRow()
            cat.ID = 1 : cat.ParentID = 0 : cat.CategoryTitle = "Science"
            ds.CV_Categories.AddCV_CategoriesRow(cat)
            Dim video = ds.CV_Videos.NewCV_VideosRow()
            video.ID = 10 : video.CategoryID = 1 : video.ObjectTypeID = 1 : video.VideoTitle = "Cells" : video.LocationRef = locationRef
            ds.CV_Videos.AddCV_VideosRow(video)
            For i = 0 To chapters.Length - 1
                Dim row = ds.CV_VideoChapters.NewCV_VideoChaptersRow()
                row.ID = CInt(chapters(i)(0)) : row.VideoID = 10 : row.ChapterNumber = i + 1 : row.ChapterTitle = "Part " & (i + 1)
                row.FileExtension = CStr(chapters(i)(1)) : row.FileStatus = CInt(chapters(i)(2)) : row.Checksum = CStr(chapters(i)(3))
                ds.CV_VideoChapters.AddCV_VideoChaptersRow(row)
            Next
            ds.AcceptChanges()
            Return New CVVideoBinding("Cells", New CvdbRecord() With {.ID = 10})
        End Function

        Public Shared Function Folder() As String
            Dim dir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cc037_" & Guid.NewGuid().ToString("N")) & "/"
            Directory.CreateDirectory(dir)
            Return dir
        End Function

        ''' <summary>A two-second video made by ffmpeg (frame size w x h; extension picks the container).</summary>
        Public Shared Function Media(path As String, Optional w As Integer = 160, Optional h As Integer = 120) As String
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path))
            Dim codecs = If(path.EndsWith(".avi"), "-c:v mpeg4 -c:a mp3", "-c:v libx264 -qp 0 -c:a aac -f mp4")
            Using p = Process.Start(New ProcessStartInfo("ffmpeg", String.Format("-loglevel error -y -f lavfi -i testsrc=size={0}x{1}:rate=25:duration=2 -f lavfi -i sine=duration=2 {2} -shortest ""{3}""", w, h, codecs, path)) With {.UseShellExecute = False})
                p.WaitForExit()
            End Using
            Return path
        End Function

        ''' <summary>A chapter file as the library stores it: encrypted (its first 64 KB) with the product's own scheme.</summary>
        Public Shared Function Stored(path As String) As String
            Media(path)
            Using crypto As New CvCrypto()
                crypto.EncryptFile(path)
            End Using
            Return path
        End Function
    End Class

    ''' <summary>Clicks another program's windows on the X display as a user does (X names Mono's windows by their text).</summary>
    Friend NotInheritable Class XScreen
        Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
        Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (d As IntPtr) As IntPtr
        Private Declare Function XQueryTree Lib "libX11.so.6" (d As IntPtr, w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef n As Integer) As Integer
        Private Declare Function XFetchName Lib "libX11.so.6" (d As IntPtr, w As IntPtr, ByRef name As IntPtr) As Integer
        Private Declare Function XSendEvent Lib "libX11.so.6" (d As IntPtr, w As IntPtr, propagate As Boolean, mask As IntPtr, ByRef e As XButtonEvent) As Integer
        Private Declare Function XSync Lib "libX11.so.6" (d As IntPtr, discard As Boolean) As Integer
        Private Delegate Function ErrorHandler(d As IntPtr, e As IntPtr) As Integer
        Private Declare Function XSetErrorHandler Lib "libX11.so.6" (handler As ErrorHandler) As IntPtr
        ' A window the program drops while it is searched is skipped, not fatal.
        Private Shared ReadOnly Skip As ErrorHandler = Function(d, e) 0
        Private ReadOnly d As IntPtr = XOpenDisplay(IntPtr.Zero)

        <StructLayout(LayoutKind.Sequential, Size:=192)>
        Private Structure XButtonEvent
            Public type As Integer, serial As IntPtr, sendEvent As Integer, display, window, root, subwindow, time As IntPtr
            Public x, y, xRoot, yRoot As Integer, state, button As UInteger, sameScreen As Integer
        End Structure

        Private Function Find(w As IntPtr, name As String) As IntPtr
            Dim text, root, parent, children As IntPtr, n As Integer
            If XFetchName(d, w, text) <> 0 AndAlso Marshal.PtrToStringAnsi(text) = name Then Return w
            XQueryTree(d, w, root, parent, children, n)
            For i = 0 To n - 1
                Dim found = Find(Marshal.ReadIntPtr(children, i * IntPtr.Size), name)
                If found <> IntPtr.Zero Then Return found
            Next
            Return IntPtr.Zero
        End Function

        ''' <summary>Once the window titled top shows the page (a window named so), presses and releases the left button
        ''' on the client area (the named window's child) of its window named button.</summary>
        Public Sub Click(top As String, page As String, button As String)
            XSetErrorHandler(Skip)
            Dim target = IntPtr.Zero, until = DateTime.Now.AddSeconds(60)
            While target = IntPtr.Zero AndAlso DateTime.Now < until
                Dim window = Find(XDefaultRootWindow(d), top)
                If window <> IntPtr.Zero AndAlso Find(window, page) <> IntPtr.Zero Then target = Find(window, button) Else Thread.Sleep(200)
            End While
            Dim root, parent, children As IntPtr, n As Integer
            XQueryTree(d, target, root, parent, children, n)
            For Each type In {4, 5}     ' ButtonPress, ButtonRelease (with Button1 held)
                Dim e As New XButtonEvent With {.type = type, .display = d, .window = Marshal.ReadIntPtr(children), .root = root, .x = 5, .y = 5, .button = 1, .sameScreen = 1, .state = If(type = 5, 256UI, 0UI)}
                XSendEvent(d, e.window, False, IntPtr.Zero, e)
            Next
            XSync(d, False)
        End Sub
    End Class

    ''' <summary>Start-up: the registry values it reads, the library-server check, and where Jet stops it here.</summary>
    <Collection("ElvaRia registry")>
    Public Class StartupTests

        Private Shared Sub SetLibrary(values As Dictionary(Of String, Object))
            Using key = Registry.LocalMachine.CreateSubKey(FormRun.LibraryKey)
                For Each name In key.GetValueNames()
                    key.DeleteValue(name)
                Next
                For Each v In values
                    key.SetValue(v.Key, v.Value)
                Next
            End Using
        End Sub

        <Fact>
        Public Sub ReadsTheLibraryKeysAndStopsAtTheJetDatabase()
            Dim dir = FormRun.Folder()
            File.WriteAllText(dir & "CVDB.mdb", "")
            SetLibrary(New Dictionary(Of String, Object) From {{"DatabasePath", dir & "CVDB.mdb"}, {"DataPath", dir & "Data"}, {"LocalCachePath", dir & "Cache"}, {"RemoveBinaryData", 1}})
            Using home = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Home")
                home.SetValue("LocalCacheEnabled", 0)
            End Using
            Try
                Dim ex = Assert.ThrowsAny(Of Exception)(Sub() FormRun.Run(Sub(r) r.Call("MainForm_Load", r.Form, EventArgs.Empty)))
                Assert.IsType(Of NotImplementedException)(ex.InnerException.InnerException)
                Assert.True(MainForm.isLocalManager)
                Assert.Equal(dir & "Data\", MainForm.DataPath)
                Assert.True(Directory.Exists(dir & "Data/Files") AndAlso Directory.Exists(dir & "Data/Subtitles"))
                Assert.Equal(dir & "Cache", MainForm.LocalCachePath)
                Assert.True(MainForm.AllowBinaryDataRemoval)
                Assert.False(MainForm.LocalCacheEnabled)
            Finally
                SetLibrary(New Dictionary(Of String, Object))
                Registry.LocalMachine.DeleteSubKey("SOFTWARE\ElvaRia\ElvaRia Home", False)
                MainForm.LocalCachePath = Nothing : MainForm.LocalCacheEnabled = True : MainForm.AllowBinaryDataRemoval = False
            End Try
        End Sub

        <Fact>
        Public Sub ExitsOffTheLibraryServer()
            SetLibrary(New Dictionary(Of String, Object) From {{"DatabasePath", "/nonexistent/CVDB.mdb"}, {"DataPath", FormRun.Folder()}})
            Try
                Dim r = FormRun.Run(Sub(run) run.Call("MainForm_Load", run.Form, EventArgs.Empty))
                Assert.False(MainForm.isLocalManager)
                Assert.Contains(r.Boxes, Function(b) b.Contains("ElvaRia Publisher Service PC"))
            Finally
                SetLibrary(New Dictionary(Of String, Object))
            End Try
        End Sub
    End Class

    ''' <summary>The form's services keep their files under the library's DataPath: each test gets a fresh one (flushed
    ''' at once, as Mono writes the registry file late).</summary>
    Public MustInherit Class DataPathTests
        Implements IDisposable

        Public Sub New()
            Using key = Registry.LocalMachine.CreateSubKey(FormRun.LibraryKey)
                key.SetValue("DataPath", FormRun.Folder())
                key.Flush()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Using key = Registry.LocalMachine.CreateSubKey(FormRun.LibraryKey)
                key.DeleteValue("DataPath", False)
                key.Flush()
            End Using
            MainForm.DataPath = Nothing
        End Sub
    End Class

    ''' <summary>The content-licence check: nothing passes it; its refusals withhold videos and refuse merges.</summary>
    <Collection("ElvaRia registry")>
    Public Class LicenceTests
        Inherits DataPathTests

        <Fact>
        Public Sub WithoutActivationEveryLicensedVideoIsWithheldAndNotCounted()
            ' The activation data would sit beside the library database; there is none.
            Using key = Registry.LocalMachine.CreateSubKey(FormRun.LibraryKey)
                key.SetValue("DatabasePath", FormRun.Folder() & "CVDB.mdb")
            End Using
            Dim r = FormRun.Run(Sub(run)
                                    run.Library(0)
                                    Dim ds = run.Source()
                                    Dim own = ds.RawData.CV_Videos.NewCV_VideosRow()
                                    own.ID = 11 : own.CategoryID = 1 : own.ObjectTypeID = 1 : own.VideoTitle = "Own" : own.LocationRef = 11 * 8379L
                                    ds.RawData.CV_Videos.AddCV_VideosRow(own)
                                    MainForm.isLocalManager = True
                                    CvRecordLicenceController.ValidateExpiredLicensedRecords(ds)
                                    Assert.Equal({10}, run.Form.InvalidVideos)
                                    run.Call("CountVideos", ds)
                                    Assert.Equal(1, MainForm.availableVideos)
                                End Sub)
            Registry.LocalMachine.CreateSubKey(FormRun.LibraryKey).DeleteValue("DatabasePath")
            Assert.Contains(r.Boxes, Function(b) b.StartsWith("ElvaRia content licence validation failed."))
        End Sub

        <Fact>
        Public Sub VideosLicensedByElvaRiaAreNotMerged()
            Dim r = FormRun.Run(Sub(run)
                                    Dim item = run.Library(10 * 9138L, {1, ".mp4", 0, ""}, {2, ".mp4", 0, ""})
                                    run.Form.StartMergeNewVideo(item)
                                End Sub)
            Assert.Contains("Merging chapters is not permitted for the licenced videos.", r.Messages)
            Assert.DoesNotContain(r.Messages, Function(m) m.StartsWith("Loading video(s)"))
        End Sub

        <Fact>
        Public Sub RenewalFailsWhenTheActivationProgramIsMissing()
            Dim renewed As Boolean = True
            Dim r = FormRun.Run(Sub(run) renewed = New Subscriptions(True, "", 1).Renew())
            Assert.False(renewed)
            Assert.Contains(r.Boxes, Function(b) b.Contains("License activation program is missing."))
        End Sub

        <Fact>
        Public Sub RenewalEndsUnrenewedWhenTheLicenceServerRefusesTheActivation()
            ' Renew starts the wizard shell beside the running program: here csharp.exe, copied beside the shell, runs it.
            Dim bin = Path.GetDirectoryName(GetType(LicenceTests).Assembly.Location) & "/", dir = FormRun.Folder()
            For Each f In {"ElvaRia.Library.InitializeWizard.exe", "ElvaRia.Library.InitializeWizard.exe.config"}
                File.Copy(bin & f, dir & f)
            Next
            File.Copy(Path.Combine(Path.GetDirectoryName(GetType(Object).Assembly.Location), "csharp.exe"), dir & "csharp.exe")
            Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\Configuration\ElvaRia").SetValue("ActivationKey", "0000ABCD")
            Dim start As New ProcessStartInfo("mono", String.Format("""{0}csharp.exe"" -r:""{1}ElvaRia.ChapterConcatenator.exe"" -e ""print(new ElvaRia.ChapterConcatenator.Subscriptions(true, null, 1).Renew());""", dir, bin)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            start.EnvironmentVariables("MONO_PATH") = bin
            Using services As New LicenseServicesHost("http://127.0.0.1:28063/licence/", Nothing), mirror As New LicenceFileMirror("http://127.0.0.1:28043/licences/"), renewal = Process.Start(start)
                ' Automatic activation, refused by the licence service and the mirror; then on to the wizard's end.
                Dim screen As New XScreen()
                screen.Click("ElvaRia Wizard", "Activate ElvaRia", "Next")
                screen.Click("ElvaRia Wizard", "Download failed", "Activate manually")
                screen.Click("ElvaRia Wizard", "Download failed", "Next")
                screen.Click("ElvaRia Wizard", "Licensed content libraries", "Next")
                screen.Click("ElvaRia Wizard", "Finished", "Close")
                Assert.True(renewal.WaitForExit(60000), "the renewal did not end")
                Assert.EndsWith("False", renewal.StandardOutput.ReadToEnd().Trim())
                Assert.NotEmpty(services.StandIn.Requests)
            End Using
        End Sub
    End Class

    ''' <summary>Merging a video's chapters: gathering the files, transcoding, stitching, and the Jet record step.</summary>
    <Collection("ElvaRia registry")>
    Public Class MergeTests
        Inherits DataPathTests

        ''' <summary>The record step reached the library database (Jet; here no database is set up) and reported its error -1530.</summary>
        Private Shared Function RecordStepReached(r As FormRun) As Boolean
            Return r.Boxes.Any(Function(b) b.Contains("Error: -1530"))
        End Function

        <Fact>
        Public Sub MergesChaptersFromTheBinaryStoreUpToTheDatabaseRecord()
            MainForm.DataPath = FormRun.Folder()
            FormRun.Stored(MainForm.DataPath & "Files/1.mp4")
            FormRun.Stored(MainForm.DataPath & "Files/2.mp4")
            Dim item As CVVideoBinding = Nothing
            Dim r = FormRun.Run(Sub(run)
                                    item = run.Library(10 * 8379L, {1, ".mp4", 0, ""}, {2, ".mp4", 0, ""})
                                    run.Form.StartMergeNewVideo(item)
                                End Sub)
            Assert.Contains("Loading video(s) from video data repository...", r.Messages)
            Assert.Contains("Merging chapters...", r.Messages)
            Assert.Contains("Finalising video merging...", r.Messages)
            Assert.True(RecordStepReached(r))
            Assert.Equal(MergeStates.MergeFailure, item.MergeStatus)
            Assert.True(File.Exists(MainForm.DataPath & "Files/1.mp4"), "the stored chapter stays")
            Assert.False(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElvaRia", "VideoEditor", "1.ts")), "the transport stream is deleted")
        End Sub

        <Fact>
        Public Sub OneChapterIsNotMerged()
            Dim item As CVVideoBinding = Nothing
            Dim nextVideo As Boolean
            Dim r = FormRun.Run(Sub(run)
                                    item = run.Library(10 * 8379L, {1, ".mp4", 0, ""})
                                    run.Form.StartMergeNewVideo(item)
                                    nextVideo = CType(GetType(MainForm).GetField("_queueEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(run.Form), ManualResetEvent).WaitOne(0)
                                End Sub)
            Assert.NotNull(item.errorIcon)
            Assert.True(nextVideo, "the queue goes on to the next video, also when the video's row is gone")
            Assert.DoesNotContain(r.Messages, Function(m) m.StartsWith("Loading video(s)"))
        End Sub

        <Fact>
        Public Sub UsesTheLocalCacheWhenEveryChapterIsCached()
            Dim cache = FormRun.Folder()
            FormRun.Stored(cache & "Cache/Home/Media/CV_c1_MP4_360.cache")
            FormRun.Stored(cache & "Cache/Home/Media/CV_c2_MP4_360.cache")
            MainForm.LocalCachePath = cache
            Try
                Dim r = FormRun.Run(Sub(run) run.Form.StartMergeNewVideo(run.Library(10 * 8379L, {1, ".mp4", 16, "c1"}, {2, ".mp4", 16, "c2"})))
                Assert.Contains("Loading video(s) from local cache repository...", r.Messages)
                Assert.Contains("Finalising video merging...", r.Messages)
                Assert.True(RecordStepReached(r))
            Finally
                MainForm.LocalCachePath = Nothing
            End Try
        End Sub

        ''' <summary>The webplayer API (online stand-in) on 127.0.0.1 knows the video by its home link's tracking code.</summary>
        Private Shared Function Online(files As String, ParamArray chapters() As JObject) As OnlineStandIn
            Dim standIn = FormRun.Online
            Dim data As New OnlineData() With {.FilesDirectory = files}
            data.Videos.Add(New JObject(New JProperty("TrackingCode", "TC10"), New JProperty("Title", "Cells"), New JProperty("Chapters", New JArray(chapters))))
            standIn.Offline = False
            standIn.Reset(data)
            Return standIn
        End Function

        Private Shared Function HomeLinked(run As FormRun, ParamArray chapters As Object()()) As CVVideoBinding
            Dim item = run.Library(10 * 8379L, chapters)
            run.Source().RawData.CV_Videos(0)("HomeURL") = "http://127.0.0.1/?p=TC10"
            Return item
        End Function

        <Fact>
        Public Sub DownloadsAllChaptersWhenOneIsNotCachedAndMergesThem()
            Dim files = FormRun.Folder()
            FormRun.Media(files & "c1.mp4")
            FormRun.Media(files & "c2.mp4")
            MainForm.LocalCachePath = FormRun.Folder()
            FormRun.Stored(MainForm.LocalCachePath & "Cache/Home/Media/CV_c1_MP4_360.cache")
            Online(files, New JObject(New JProperty("CheckSum", "c1"), New JProperty("Has360p", True), New JProperty("Url360p", FormRun.Online.BaseUri & "files/c1.mp4")),
                                New JObject(New JProperty("CheckSum", "c2"), New JProperty("Has360p", True), New JProperty("Url360p", FormRun.Online.BaseUri & "files/c2.mp4")))
            Dim item As CVVideoBinding = Nothing
            Dim r = FormRun.Run(Sub(run)
                                    item = HomeLinked(run, {1, ".mp4", 16, "c1"}, {2, ".mp4", 16, "c2"})
                                    run.Form.StartMergeNewVideo(item)
                                    run.WaitFor(Function() run.Messages.Contains("Video chapters failed to be merged."))
                                End Sub)
            MainForm.LocalCachePath = Nothing
            Assert.Contains("One of chapters has missing cache file in local repository. Download from ElvaRia Online...", r.Messages)
            Assert.Contains("Videos are successfully downloaded.", r.Messages)
            Assert.True(RecordStepReached(r))
            Assert.Equal(1, item.NumbreOfFailures)
        End Sub

        <Fact>
        Public Sub AFailedDownloadMarksTheVideoFailedAndGoesOnToTheNext()
            Online(Nothing, New JObject(New JProperty("CheckSum", "c1"), New JProperty("Has360p", True), New JProperty("Url360p", "http://127.0.0.1:1/c1.mp4")),
                            New JObject(New JProperty("CheckSum", "c2"), New JProperty("Has360p", True), New JProperty("Url360p", "http://127.0.0.1:1/c2.mp4")))
            Dim item As CVVideoBinding = Nothing
            Dim nextVideo As Boolean
            Dim r = FormRun.Run(Sub(run)
                                    item = HomeLinked(run, {1, ".mp4", 16, "c1"}, {2, ".mp4", 16, "c2"})
                                    run.Form.StartMergeNewVideo(item)
                                    Dim queue = CType(GetType(MainForm).GetField("_queueEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(run.Form), ManualResetEvent)
                                    run.WaitFor(Function() run.Messages.Contains("Failed to download the video.") AndAlso queue.WaitOne(0))
                                    nextVideo = queue.WaitOne(0)
                                End Sub)
            Assert.True(nextVideo, "the queue goes on to the next video")
            Assert.Equal((MergeStates.MergeFailure, 1), (item.MergeStatus, item.NumbreOfFailures))
        End Sub

        <Fact>
        Public Sub OneMissingDownloadLinkAbortsTheMerge()
            Online(Nothing, New JObject(New JProperty("CheckSum", "c1"), New JProperty("Has360p", True), New JProperty("Url360p", "http://127.0.0.1:1/c1.mp4")))
            Dim r = FormRun.Run(Sub(run) run.Form.StartMergeNewVideo(HomeLinked(run, {1, ".mp4", 16, "c1"}, {2, ".mp4", 16, "c2"})))
            Assert.Contains("There is 1 chapter missing online download link. The video merging operation is aborted.", r.Messages)
        End Sub

        <Fact>
        Public Sub TakesTheLowestResolutionDownloadLink()
            Online(Nothing, New JObject(New JProperty("CheckSum", "c1"), New JProperty("Has1080p", True), New JProperty("Has720p", True), New JProperty("Url720p", "u720"), New JProperty("Has480p", True), New JProperty("Url480p", "u480")),
                   New JObject(New JProperty("CheckSum", "c2"), New JProperty("Has240p", True), New JProperty("Url240p", "u240"), New JProperty("Url360p", "u360")))
            Dim links As Object = Nothing
            FormRun.Run(Sub(run)
                            Dim pkg As New ClkPackage() With {.HomeDirectLink = "http://127.0.0.1/?p=TC10"}
                            links = run.Call("GetChapterFileDownloadLinks", pkg, New List(Of String) From {"c1", "c2"})
                        End Sub)
            Assert.Equal({"u480", "u240"}, CType(links, List(Of String)))
        End Sub

        <Fact>
        Public Sub TranscodesAChapterToMp4WithFfmpeg()
            Dim dir = FormRun.Folder()
            Dim avi = FormRun.Media(dir & "1.avi")
            Dim output As String = Nothing, errorMsg As String = Nothing, done As Boolean
            FormRun.Run(Sub(run) done = New VideoTranscoder(run.Form).TranscodeVideo(avi, dir & "transcode.txt", output, errorMsg))
            Assert.True(done, errorMsg)
            Assert.Equal(".mp4", Path.GetExtension(output))
            Assert.True(New FileInfo(output).Length > 0)
            File.Delete(output)
            ' The conversion's log file is closed with it: later log lines go elsewhere.
            CaptureAndConvert.Utilities.Logger.Log("after the conversion")
            Assert.DoesNotContain("after the conversion", File.ReadAllText(dir & "transcode.txt"))
        End Sub

        <Fact>
        Public Sub StitchMismatchesBecomeMessages()
            Dim dir = FormRun.Folder()
            Dim files As New List(Of String) From {FormRun.Media(dir & "1.mp4"), FormRun.Media(dir & "2.mp4", 320, 240)}
            Dim merged As String = Nothing, srt As String = Nothing, done As Boolean = True
            Dim r = FormRun.Run(Sub(run) done = CBool(run.Call("PerformVideoMerging", files, New List(Of ClkPackage.Chapter), merged, srt)))
            Assert.False(done)
            Assert.Contains("Failed to merge the videos due to different frame size among the selected chapters.", r.Messages)
        End Sub
    End Class

    ''' <summary>The proxy check at start: a refused proxy offers the Network options.</summary>
    <Collection("ElvaRia registry")>
    Public Class ProxyCheckTests

        <Fact>
        Public Sub RefusedProxyOffersTheNetworkOptions()
            Using reg As New ZalroNexTests.RegistryScope(), proxy = New HttpProxyServer() With {.RequiredUser = "jo", .RequiredPassword = "pw"}.Start()
                reg.SetLibrary("useProxyServer", 1)
                reg.SetLibrary("proxyAddress", "127.0.0.1")
                reg.SetLibrary("proxyPort", proxy.Port.ToString())
                reg.SetLibrary("DataPath", FormRun.Folder())
                Dim r = FormRun.Run(Sub(run)
                                        run.Call("StartProxyValidation")
                                        run.WaitFor(Function() run.Boxes.Count > 0)
                                    End Sub, DialogResult.No)
                Assert.Contains(r.Boxes, Function(b) b.EndsWith("Would you like to update the username/password now?"))
                Assert.Contains(proxy.Requests, Function(q) q.StartsWith("GET http://www.elvaria.example/"))
            End Using
        End Sub
    End Class
End Namespace
