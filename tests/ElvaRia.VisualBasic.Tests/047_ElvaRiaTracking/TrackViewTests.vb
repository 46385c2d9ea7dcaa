Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports ElvaRia.Tracking
Imports ElvaRia.VisualBasic.Tests.OBLETRAManagerTests
Imports Xunit

Namespace ElvaRiaTrackingTests

    ''' <summary>A column evaluator of the tests: "done" from 100 % on.</summary>
    Public Class DoneEvaluator
        Implements ITrackListViewEvaluator

        Public Function Eval(track As ITrackListener) As String Implements ITrackListViewEvaluator.Eval
            Return If(CInt(track("Progress")) >= 100, "done", "running")
        End Function
    End Class

    ''' <summary>The TrackView (list and trace box) on a TracksSource connected to the tracks host, under Xvfb.</summary>
    <Collection("ElvaRia tracks host")>
    Public Class TrackViewTests

        Private Const ViewXml As String =
            "<view maxCount='10'><listView command='ElvaRia.Tracking.OpenFileCommand, ElvaRia.Tracking'>" &
            "<column text='Name' property=':name' width='80' />" &
            "<column text='Progress' property='progress' format='{0} %' textAlign='Right' />" &
            "<column text='Elapsed' property='Elapsed' format='{0}' formatProvider='ElvaRia.Tracking.TimeSpanFormatter, ElvaRia.Tracking' />" &
            "<column text='State' customVal='true' evaluator='ElvaRia.VisualBasic.Tests.ElvaRiaTrackingTests.DoneEvaluator, ElvaRia.VisualBasic.Tests' />" &
            "</listView><traceBox trace='Message' /></view>"

        Private Shared Function Row(item As ListViewItem) As String
            Return String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))
        End Function

        <Fact>
        Public Sub ViewShowsOneRowPerTrackWithEvaluatedColumnsAndTraces()
            Dim root = Path.Combine(Path.GetTempPath(), "tracks_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(root)
            Try
                Using host As New TracksHostScope(), manager = TracksManagerAccessor.Default.GetManager(TracksHostScope.Url),
                      form As New Form(), source As New TracksSource() With {.Filter = "^Upload$"}
                    Dim view As New TrackView() With {.Dock = DockStyle.Fill}
                    form.Controls.Add(view)
                    form.Show()
                    Dim doc As New XmlDocument()
                    doc.LoadXml(ViewXml)
                    view.Configure(doc.DocumentElement)
                    Dim list = view.Controls.OfType(Of TrackListView)().Single()
                    Dim trace = view.Controls.OfType(Of TrackTraceBox)().Single()

                    Dim first = CType(manager.CreateProvider("Lecture 1", "Upload", New Hashtable From {
                        {"Progress", 20}, {"Elapsed", New TimeSpan(1, 2, 3, 4)}, {"Message", "queued"}}), TrackProvider)
                    CType(manager.CreateProvider("Backup", "Other", Nothing), IDisposable).Dispose()
                    view.TracksSource = source
                    source.Connect(TracksHostScope.Url)
                    Assert.Equal({"Lecture 1|20 %|02:03:04|running"}, list.Items.Cast(Of ListViewItem)().Select(AddressOf Row))

                    Dim second = CType(manager.CreateProvider("Lecture 2", "Upload", New Hashtable From {{"Progress", 0}, {"Elapsed", TimeSpan.FromSeconds(5)}}), TrackProvider)
                    Assert.True(TracksHostScope.WaitUntil(Function() list.Items.Count = 2))
                    first("Progress") = 100
                    first("Message") = "uploaded"
                    Assert.True(TracksHostScope.WaitUntil(Function() Row(list.Items(1)) = "Lecture 1|100 %|02:03:04|done"))
                    Assert.Equal("Lecture 2|0 %|00:00:05|running", Row(list.Items(0)))

                    list.Items(0).Selected = True
                    list.Items(1).Selected = True
                    Assert.True(TracksHostScope.WaitUntil(Function() trace.Text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).SequenceEqual({"queued", "uploaded"})))

                    Dim editor = RecordingExe.Make(root, "viewer.exe", withEditorGuid:=False, sleepMs:=0)
                    first("Uri") = editor
                    Assert.True(TracksHostScope.WaitUntil(Function() CType(list.Items(1).Tag, ITrackListener)("Uri") IsNot Nothing))
                    GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(list, {EventArgs.Empty})
                    Assert.NotNull(RecordingExe.RecordedArgs(editor))

                    For Each item As ListViewItem In list.Items
                        CType(item.Tag, ITrackListener).Dispose()
                    Next
                    source.Disconnect()
                    first.Dispose()
                    second.Dispose()
                End Using
            Finally
                Directory.Delete(root, True)
            End Try
        End Sub

        <Fact>
        Public Sub ListViewWithoutColumnsStillListsTheTracks()
            Using host As New TracksHostScope(), manager = TracksManagerAccessor.Default.GetManager(TracksHostScope.Url),
                  form As New Form(), source As New TracksSource()
                Dim list As New TrackListView()
                form.Controls.Add(list)
                form.Show()
                Dim upload = CType(manager.CreateProvider("Lecture 1", "Upload", Nothing), TrackProvider)
                list.TracksSource = source
                source.Connect(TracksHostScope.Url)

                Assert.Equal(upload.ID, CType(list.Items.Cast(Of ListViewItem)().Single().Tag, ITrackListener).ID)
                CType(list.Items(0).Tag, ITrackListener).Dispose()
                source.Disconnect()
                upload.Dispose()
            End Using
        End Sub

        <Fact>
        Public Sub ViewTakenOffItsSourceNoLongerHandlesThatSource()
            Using host As New TracksHostScope(), form As New Form(), source As New TracksSource()
                Dim view As New TrackView()
                form.Controls.Add(view)
                form.Show()
                view.TracksSource = source
                source.Connect(TracksHostScope.Url)
                view.TracksSource = Nothing

                ' Its status change reaches neither the list nor the trace box, which now have no source.
                source.Disconnect()
                Assert.Equal(TrackStatus.Null, source.Status)
            End Using
        End Sub

    End Class

End Namespace
