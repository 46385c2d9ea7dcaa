Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ElvaRia.VisualBasic.Tests.SelvoRaTests
Imports ElvaRiaPackageUtil
Imports UsageReport
Imports Xunit

Namespace UsageReportTests

    <Collection("042 UsageReport")>
    Public Class UsageReportTests

        ''' <summary>The log of the form tests: bob (DOM) and amy (SCH) this month, bob's old visit 8 months ago.</summary>
        Private Shared Function RecentLog() As String()
            Dim today = UsageScope.Day(1), old = Date.Today.AddMonths(-8).ToString("yyyy-MM-dd")
            Return {
                $"2|5|DOM\bob@PC1|{today}|10:00", $"1|50.mp4|DOM\bob@PC1|{today}|10:01", $"1|50.mp4|DOM\bob@PC1|{today}|10:02",
                $"1|51.mp4|DOM\bob@PC1|{today}|10:03", $"2|5|SCH\amy@PC2|{today}|11:00", $"1|51.mp4|SCH\amy@PC2|{today}|11:01",
                $"22|6|SCH\amy@PC2|{today}|11:05", $"25|60.mp3|SCH\amy@PC2|{today}|11:06", $"11|x|maths|SCH\amy@PC2|{today}|11:10",
                $"2|7|DOM\bob@PC1|{old}|09:00", $"1|70.mp4|DOM\bob@PC1|{old}|09:01"}
        End Function

        <Fact>
        Public Sub ParsesTheRequestLogIntoDetailBinaryAndSearchRequests()
            Dim culture = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Try
                Using scope As New UsageScope("2|5|DOM\bob@PC1|31/03/2021|9.05 pm", "1|1234.mp4|bob@PC1|2021-03-06|10:00",
                                              "26|cover.jpg|amy|2021-03-06|10:00", "11|x|maths|DOM\amy@PC2|2021-03-06|10:00",
                                              "99|5|DOM\bob@PC1|2021-03-06|10:00", "2|abc|DOM\bob@PC1|2021-03-06|10:00", "4|5|x|y|z",
                                              "not a request", "", "2|5|DOM\bob@PC1")
                    CvRequestData.Refresh()

                    Dim detail = Assert.Single(CvRequestData.DetailRequest)
                    Assert.Equal((2, 5, "DOM", "bob", "PC1"), (detail.Command, detail.RecordID, detail.ClientDetails.Domain, detail.ClientDetails.User, detail.ClientDetails.Machine))
                    Assert.Equal(New Date(2021, 3, 31), detail.RequestDate)
                    Assert.Equal(New TimeSpan(21, 5, 0), detail.RequestTime.TimeOfDay)

                    Assert.Equal(2, CvRequestData.BinaryRequest.Count)
                    Assert.Equal((1234, ".mp4", Nothing, "bob", "PC1"), (CvRequestData.BinaryRequest(0).BinaryFile.ID, CvRequestData.BinaryRequest(0).BinaryFile.Extension,
                                 CvRequestData.BinaryRequest(0).ClientDetails.Domain, CvRequestData.BinaryRequest(0).ClientDetails.User, CvRequestData.BinaryRequest(0).ClientDetails.Machine))
                    Assert.Null(CvRequestData.BinaryRequest(1).BinaryFile)
                    Assert.Equal("amy", CvRequestData.BinaryRequest(1).ClientDetails.User)

                    Dim search = Assert.Single(CvRequestData.SearchRequest)
                    Assert.Equal(("maths", "amy", New Date(2021, 3, 6)), (search.KeyWords, search.ClientDetails.User, search.RequestDate))
                End Using
            Finally
                Thread.CurrentThread.CurrentCulture = culture
            End Try
        End Sub

        <Fact>
        Public Sub NoonWithPmStaysNoon()
            Dim culture = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Try
                Using scope As New UsageScope("2|5|DOM\bob@PC1|2021-03-06|12.30 pm")
                    CvRequestData.Refresh()
                    Assert.Equal(New TimeSpan(12, 30, 0), Assert.Single(CvRequestData.DetailRequest).RequestTime.TimeOfDay)
                End Using
            Finally
                Thread.CurrentThread.CurrentCulture = culture
            End Try
        End Sub

        <Fact>
        Public Sub DownloadsByUserSkipADownloadWithoutClient()
            Using scope As New UsageScope(RecentLog().Concat({$"1|50.mp4||{UsageScope.Day(1)}|10:05"}).ToArray())
                scope.LoadLibrary()
                CvRequestData.Refresh()
                CvRequestDataAccess.Criteria = New CvReportCriteria("ALL USERS", "ALL DOMAINS", Date.Today.AddMonths(-6), Date.Today)

                Dim users = CvRequestDataAccess.GetRecordBinaryRequestGroupByUser(5)
                Assert.Equal({"bob|3", "amy|1"}, users.Select(Function(u) u.User.User & "|" & u.RequestInfoList.Count))
            End Using
        End Sub

        <Fact>
        Public Sub MissingLogIsCreatedEmptyByTheFormAndGivesEmptyLists()
            Using scope As New UsageScope()
                File.Delete(scope.LogFile)
                Using form As New UsageReportForm()
                    Assert.True(File.Exists(scope.LogFile))
                End Using
                CvRequestData.Refresh()
                Assert.Empty(CvRequestData.DetailRequest)
                Assert.Empty(CvRequestData.BinaryRequest)
                Assert.Empty(CvRequestData.SearchRequest)

                File.Delete(scope.LogFile)
                CvRequestData.LastWriteTime = 0
                Assert.Throws(Of FileNotFoundException)(Sub() CvRequestData.Refresh())
            End Using
        End Sub

        <Fact>
        Public Sub LibraryListsAreBuiltFromTheLibraryData()
            Using scope As New UsageScope()
                scope.Record(8, 0, ClkPackage.ObjectType.Video, "Discovery page", "http://home.mediahub.example/")
                Dim page = scope.Data.CV_Resources.NewCV_ResourcesRow()
                page.ID = 80 : page.VideoID = 8 : page.ResourceTitle = "Page" : page.Filename = ".html"
                scope.Data.CV_Resources.AddCV_ResourcesRow(page)
                scope.Category(9, 42, "Orphan")
                scope.LoadLibrary()

                Assert.Equal({"Science"}, CvLibraryDataAccessor.GetChildCategories(0).Select(Function(c) c.Title))
                Assert.Equal({"Physics"}, CvLibraryDataAccessor.GetChildCategories(1).Select(Function(c) c.Title))
                Assert.Equal({"Discovery page", "Old news"}, CvLibraryDataAccessor.GetRecordList(0, ClkPackage.ObjectType.Video).Select(Function(r) r.Title))
                Assert.Equal({"Songs"}, CvLibraryDataAccessor.GetRecordList(1, ClkPackage.ObjectType.Audio).Select(Function(r) r.Title))
                Assert.Equal({50, 51, 70}, CvLibraryData.VideoChapterList.Keys.OrderBy(Function(k) k))
                Assert.Equal(CvLibraryServerInfo.BinaryDataPath & "Files\50.mp4", CvLibraryData.VideoChapterList(50).Path)
                Assert.Equal("Atoms", CvLibraryDataAccessor.GetRecordByChapterID(ClkPackage.ObjectType.Video, 51).Title)
                Assert.Equal("Lesson A", CvLibraryData.LessonList(3).Name)
                Assert.Equal({8}, CvLibraryData.DiscoveryLibrary.RecordList.Keys)
                Assert.Equal({80}, CvLibraryData.DiscoveryLibrary.ChapterList.Keys)
            End Using
        End Sub

        <Fact>
        Public Sub ByUserTabShowsStatisticsAndFiltersByUserDomainAndDate()
            Using scope As New UsageScope(RecentLog()), boxes As New MessageBoxAnswerer()
                scope.LoadLibrary()
                Using form As New UsageReportForm()
                    form.Show()
                    Application.DoEvents()
                    ' Jet does not run here: the library load reports it and the report keeps the library given above.
                    Assert.Contains(boxes.Texts, Function(t) t.StartsWith("An error has occurred whilst loading ElvaRia content."))

                    Assert.Equal("1", Statistic(form, "Videos Accessed"))
                    Assert.Equal("4", Statistic(form, "Video Chapters Downloaded"))
                    Assert.Equal("2", Statistic(form, "Distinct Video Chapters Downloaded"))
                    Assert.Equal("1", Statistic(form, "Library Searches"))
                    Assert.Equal({"Title", "Atoms|4"}, Rows(form, "lvVideoAccessedUser"))
                    Assert.Equal("Songs", Rows(form, "lvLastUseUser").Last().Split("|"c)(1))

                    ' Double-click on Atoms opens its chapters under it.
                    Dim videos = FormDriver.Ctl(Of ListView)(form, "lvVideoAccessedUser")
                    Dim bounds = videos.Items(1).Bounds
                    Cursor.Position = videos.PointToScreen(New Drawing.Point(bounds.Left + 40, bounds.Top + bounds.Height \ 2))
                    GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(videos, {EventArgs.Empty})
                    Assert.Equal({"Title", "Atoms|4", "     Part 1|2", "     Part 2|2"}, Rows(form, "lvVideoAccessedUser"))

                    Dim users = FormDriver.Ctl(Of ComboBox)(form, "cmbFilterByUser")
                    users.SelectedIndex = users.FindStringExact("bob")
                    Assert.Equal({"Title", "Atoms|3"}, Rows(form, "lvVideoAccessedUser"))
                    Assert.Equal("0", Statistic(form, "Audio Items Accessed"))

                    Dim domains = FormDriver.Ctl(Of ComboBox)(form, "cmbFilterByDomain")
                    domains.SelectedIndex = domains.FindStringExact("SCH")
                    Assert.Equal({"Title", "Atoms|1"}, Rows(form, "lvVideoAccessedUser"))
                    Assert.Equal("1", Statistic(form, "Audio Items Accessed"))

                    domains.SelectedIndex = 0
                    FormDriver.Ctl(Of DateTimePicker)(form, "dtpDateFromUser").Value = Date.Today.AddYears(-1)
                    Assert.Equal({"Title", "Atoms|4", "Old news|1"}, Rows(form, "lvVideoAccessedUser"))
                    form.Close()
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ByContentTabShowsTheLibraryTreeAndWhoOpenedARecord()
            Using scope As New UsageScope(RecentLog()), boxes As New MessageBoxAnswerer()
                scope.LoadLibrary()
                Using form As New UsageReportForm()
                    form.Show()
                    Application.DoEvents()
                    FormDriver.Ctl(Of TabControl)(form, "tabMain").SelectedIndex = 1

                    Dim tree = FormDriver.Ctl(Of TreeView)(form, "tvLibraryRecords")
                    Dim root = Assert.Single(tree.Nodes.Cast(Of TreeNode)())
                    Assert.Equal("My Library", root.Text)
                    Assert.Equal({"Science", "Old news"}, root.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                    Dim science = root.Nodes(0)
                    Assert.Equal({"Physics", "Songs"}, science.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))

                    tree.SelectedNode = science.Nodes(0).Nodes(0)
                    Assert.Equal({"DOM\bob|3", "SCH\amy|1", "Total|4"}, Rows(form, "lvVideoAccessedLib").Select(Function(r) r.Trim()))
                    Dim panel = FormDriver.Ctl(Of ListView)(form, "lvVideoAccessedLib")
                    Assert.True(FormDriver.PumpUntil(Function() panel.Height = 416))

                    FormDriver.Ctl(Of ComboBox)(form, "cmbFilterByType").SelectedItem = "Audio"
                    Assert.Equal({"Science"}, tree.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                    Assert.Equal({"Physics", "Songs"}, tree.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                    form.Close()
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ByContentTabCountsTheRecordAgainInTheNewDateRange()
            Using scope As New UsageScope(RecentLog()), boxes As New MessageBoxAnswerer()
                scope.LoadLibrary()
                Using form As New UsageReportForm()
                    form.Show()
                    Application.DoEvents()
                    FormDriver.Ctl(Of TabControl)(form, "tabMain").SelectedIndex = 1
                    Dim tree = FormDriver.Ctl(Of TreeView)(form, "tvLibraryRecords")
                    tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Old news")
                    Assert.Empty(Rows(form, "lvVideoAccessedLib"))

                    FormDriver.Ctl(Of DateTimePicker)(form, "dtpDateFromLib").Value = Date.Today.AddYears(-1)
                    Assert.Equal({"DOM\bob|1", "Total|1"}, Rows(form, "lvVideoAccessedLib").Select(Function(r) r.Trim()))
                    form.Close()
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ExportCopiesTheTemplateAndReportsAFailedStepAsAborted()
            Using scope As New UsageScope(RecentLog())
                scope.LoadLibrary()
                CvRequestData.Refresh()
                CvRequestDataAccess.Criteria = New CvReportCriteria("ALL USERS", "ALL DOMAINS", Date.Today.AddMonths(-6), Date.Today)

                ' The Excel provider (Jet) does not run here: each range's step logs its failure and the export
                ' goes on, so the report is the unfilled template.
                Dim export = RunExport(Path.Combine(scope.Root, "report.xls"))
                Assert.Equal("Finished", export.Item1)
                Assert.True(File.Exists(Path.Combine(scope.Root, "report.xls")))
                ' It holds the named ranges the steps write into (an .xls keeps their names as plain text).
                Dim report = Text.Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(Path.Combine(scope.Root, "report.xls")))
                Assert.All({"SearchCriteria", "StatisticsSummary", "StatisticsVideoAccess", "StatisticsAudioAccess", "StatisticsImageCollectionAccess", "StatisticsLearningObjectAccess"}, Sub(name) Assert.Contains(name, report))

                ' The report cannot be copied to a missing folder.
                export = RunExport(Path.Combine(scope.Root, "missing", "report.xls"))
                Assert.Equal("Aborted", export.Item1)
                Assert.StartsWith("ElvaRia Usage Report encountered an error while saving the report", export.Item2.Message)
                Assert.NotNull(export.Item2.Exception)

                ' The template cannot be written where the temporary report goes.
                Dim tempReport = CvExportController.GenerateExcelFilePath()
                File.Delete(tempReport)
                Directory.CreateDirectory(tempReport)
                Try
                    export = RunExport(Path.Combine(scope.Root, "report2.xls"))
                Finally
                    Directory.Delete(tempReport)
                End Try
                Assert.Equal("Aborted", export.Item1)
                Assert.StartsWith("ElvaRia Usage Report encountered an error while creating the usage report file", export.Item2.Message)
                Assert.False(File.Exists(Path.Combine(scope.Root, "report2.xls")))
            End Using
        End Sub

        ''' <summary>Runs an export as the form starts it (with a progress displayer service) and waits for its end.</summary>
        Private Shared Function RunExport(destination As String) As (String, CvEventArgs)
            Dim container As New System.ComponentModel.Design.ServiceContainer()
            container.AddService(GetType(IProgressDisplayer), New Displayer())
            Dim result As (String, CvEventArgs) = (Nothing, Nothing)
            Using exporter As New CvExportController(container)
                AddHandler exporter.ProcedureFinished, Sub(s, e) result = ("Finished", TryCast(e, CvEventArgs))
                AddHandler exporter.ProcedureAborted, Sub(s, e) result = ("Aborted", TryCast(e, CvEventArgs))
                exporter.DestinationFilePath = destination
                exporter.Start(Nothing)
                exporter.Wait()
            End Using
            Return result
        End Function

        Private Class Displayer
            Implements IProgressDisplayer
            Public Property Message As String Implements IProgressDisplayer.Message
        End Class

        Private Shared Function Statistic(form As Form, title As String) As String
            Return FormDriver.Ctl(Of ListView)(form, "lvUsageStatistics").Items.Cast(Of ListViewItem)().First(Function(i) i.Text = title).SubItems(1).Text
        End Function

        Private Shared Function Rows(form As Form, list As String) As String()
            Return FormDriver.Ctl(Of ListView)(form, list).Items.Cast(Of ListViewItem)().
                Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).ToArray()
        End Function
    End Class

End Namespace
