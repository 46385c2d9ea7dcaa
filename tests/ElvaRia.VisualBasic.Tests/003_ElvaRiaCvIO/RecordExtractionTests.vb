Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ElvaRia.CvIO
Imports ElvaRiaPackageUtil
Imports Xunit

Namespace CvIoTests

    ''' <summary>The Record Extraction Facility on a library made for the tests (CvIoLibrary); forms under Xvfb.</summary>
    <Collection("ElvaRia registry")>
    Public Class RecordExtractionTests

        Private Const MB As Long = 1048576

        ''' <summary>Runs one process of a new extractor on the library and returns the event that ended it.</summary>
        Private Shared Function Run(extractor As CvExtractor, start As Action(Of CvExtractor)) As KeyValuePair(Of String, CvEventArgs)
            Dim ended As New BlockingCollection(Of KeyValuePair(Of String, CvEventArgs))
            AddHandler extractor.AnalyseFinished, Sub(s, e) ended.Add(New KeyValuePair(Of String, CvEventArgs)("AnalyseFinished", e))
            AddHandler extractor.AnalyseAborted, Sub(s, e) ended.Add(New KeyValuePair(Of String, CvEventArgs)("AnalyseAborted", e))
            AddHandler extractor.ExtractionFinished, Sub(s, e) ended.Add(New KeyValuePair(Of String, CvEventArgs)("ExtractionFinished", e))
            AddHandler extractor.ExtractionAborted, Sub(s, e) ended.Add(New KeyValuePair(Of String, CvEventArgs)("ExtractionAborted", e))
            start(extractor)
            Dim result As KeyValuePair(Of String, CvEventArgs) = Nothing
            Assert.True(ended.TryTake(result, 20000), "the process did not end")
            Return result
        End Function

        Private Shared Function Analyse(library As CvIoLibrary) As CvExtractor
            Dim extractor As New CvExtractor() With {.DataSource = library.Source()}
            Assert.Equal("AnalyseFinished", Run(extractor, Sub(x) x.StartAnalyseNonCvVideoDetailsProcess()).Key)
            Return extractor
        End Function

        Private Shared Function Tree(category As LibraryCategory) As String
            Return category.Title & "[" & String.Join(",", category.Children.Cast(Of LibraryCategory)().Select(AddressOf Tree).Concat(
                category.Videos.Select(Function(v) v.ID & ":" & v.TotalSize))) & "]"
        End Function

        <Fact>
        Public Sub AnalysisBuildsCategoryTreeOfUnlicensedRecordsWithSizes()
            Using library As New CvIoLibrary(), extractor = Analyse(library)
                Dim root = CvState.GetCurrentState().RootCategory

                Dim size10 = MB + 1000 + 2001 + 2002 + 30 + 400
                Assert.Equal($"[Science[Physics[10:{size10},11:{MB}]],Empty[],13:{MB}]", Tree(root))
                Assert.Equal(3, root.GetNumberOfVideos())
                Assert.Equal(1.0, extractor.Progress.Progress)
            End Using
        End Sub

        <Fact>
        Public Sub AnalysisWithoutLibraryDatabaseIsAborted()
            Using library As New CvIoLibrary(), extractor As New CvExtractor()
                Dim ended = Run(extractor, Sub(x) x.StartAnalyseNonCvVideoDetailsProcess())

                Assert.Equal("AnalyseAborted", ended.Key)
                Assert.Equal("The library could not be analysed.", ended.Value.Message)
                Assert.NotNull(ended.Value.Exception)
            End Using
        End Sub

        ''' <summary>
        ''' The dialog: Load analyses and builds the tree; checking a category checks its videos and its parents; the
        ''' title counts them; Start extracts each checked record's .clk package (the default part) into folders after
        ''' the categories, the second record of the same title in a " (0)" folder.
        ''' </summary>
        <Fact>
        Public Sub DialogAnalysesChecksAndExtractsClkPackages()
            Using library As New CvIoLibrary(), form As New frmExtractAll()
                Dim ctrl = CType(GetType(frmExtractAll).GetField("cntCtrl", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), CvExtractor)
                ctrl.DataSource = library.Source()
                form.Show()
                Dim tree = CType(form.Controls.Find("tvVideoList", True)(0), TreeView)
                Dim title = form.Controls.Find("lblTitle", True)(0)
                Dim start = CType(form.Controls.Find("btnStart", True)(0), Button)
                Assert.True(PumpUntil(Function() title.Text.StartsWith("Number") AndAlso start.Enabled AndAlso tree.Enabled AndAlso tree.Nodes.Count = 1))
                Dim root = tree.Nodes(0)
                Assert.Equal("Test School", root.Text)
                Assert.Equal({"Science", "Uncategorised"}, root.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                Assert.Equal("Number of Videos Available: 3", title.Text)

                Dim physics = root.Nodes(0).Nodes(0)
                physics.Checked = True
                GetType(TreeView).GetMethod("OnAfterCheck", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tree, {New TreeViewEventArgs(physics, TreeViewAction.ByMouse)})
                Assert.True(physics.Nodes.Cast(Of TreeNode)().All(Function(n) n.Checked) AndAlso root.Nodes(0).Checked AndAlso root.Checked)
                Assert.Equal("Number of Videos Available: 3 (2 selected, Total Size: 2 MB)", title.Text)

                form.Controls.Find("txtDesPath", True)(0).Text = library.Destination
                start.PerformClick()
                Assert.True(PumpUntil(Function() CvState.GetCurrentState().NumExtractedVideos = 2 AndAlso tree.Enabled))

                Dim folder = Path.Combine(library.Destination, "Science", "Physics")
                Assert.Equal({"Lab Forces", "Lab Forces (0)"}, Directory.GetDirectories(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
                Assert.Equal({"Lab Forces.clk"}, Directory.GetFiles(Path.Combine(folder, "Lab Forces")).Select(AddressOf Path.GetFileName))
                Using pkg As New ClkPackage()
                    pkg.ReadClk(Path.Combine(folder, "Lab Forces", "Lab Forces.clk"), False)
                    Assert.Equal(New Object() {10, "Lab: Forces?", "Physics", 2, 1}, New Object() {pkg.ID, pkg.Title, pkg.Category.Title, pkg.Chapters.Count, pkg.Resources.Count})
                    Dim plain = pkg.Chapters(1).Extract()
                    Assert.Equal(library.Bytes("Files", "101.mp4"), File.ReadAllBytes(plain))
                    File.Delete(plain)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The options dialog sets the parts; the extraction writes them: cover, chapters as plain files, subtitles,
        ''' resources, and no .clk.
        ''' </summary>
        <Fact>
        Public Sub ExtractionWritesPartsChosenInOptions()
            Using library As New CvIoLibrary(), extractor = Analyse(library)
                Using options As New frmOption()
                    options.Show()
                    For Each box In {"chkCoverImage", "chkChapter", "chkSubtitle", "chkResource"}
                        CType(options.Controls.Find(box, True)(0), CheckBox).Checked = True
                    Next
                    CType(options.Controls.Find("chkClkFile", True)(0), CheckBox).Checked = False
                    CType(options.Controls.Find("btnOK", True)(0), Button).PerformClick()
                End Using
                Dim state = CvState.GetCurrentState()
                Assert.Equal({True, True, True, True, False}, {state.ExtractCover, state.ExtractChapter, state.ExtractSubtitle, state.ExtractResource, state.ExtractClkFile})
                Dim physics = CType(state.RootCategory.Children(0).Children(0), LibraryCategory)
                physics.Videos(0).Selected = True

                Assert.Equal("ExtractionFinished", Run(extractor, Sub(x) x.StartExtractVideoProcess(library.Destination)).Key)

                Dim folder = Path.Combine(library.Destination, "Science", "Physics", "Lab Forces")
                Assert.Equal({"Lab Forces - Chapter 1.mp4", "Lab Forces - Chapter 1.srt", "Lab Forces - Chapter 2.mp4", "Worksheet.pdf", "cover10.jpg"},
                             Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n, StringComparer.Ordinal))
                Assert.Equal(library.Bytes("Files", "100.mp4"), File.ReadAllBytes(Path.Combine(folder, "Lab Forces - Chapter 1.mp4")))
                Assert.Equal(library.Bytes("Subtitles", "100.srt"), File.ReadAllBytes(Path.Combine(folder, "Lab Forces - Chapter 1.srt")))
                Assert.Equal(1, state.NumExtractedVideos)
            End Using
        End Sub

        ''' <summary>
        ''' A process stopped without waiting reports the stop (ThreadAbortException); the dialog asks before it closes
        ''' during a running analysis: No keeps it open, Yes stops the analysis and closes it.
        ''' </summary>
        <Fact>
        Public Sub StopAbortsAndClosePromptStopsRunningAnalysis()
            Using library As New CvIoLibrary()
                Dim waiting As New WaitingLibrary() With {.BinaryDirPath = library.DataDir}
                waiting.LoadLibraryContent(library.Data)
                Using extractor As New CvExtractor() With {.DataSource = waiting}
                    Dim ended = Run(extractor, Sub(x)
                                                   x.StartAnalyseNonCvVideoDetailsProcess()
                                                   Assert.True(waiting.Reached.WaitOne(20000))
                                                   x.StopProcess(False)
                                               End Sub)
                    Assert.Equal("AnalyseAborted", ended.Key)
                    Assert.IsType(Of ThreadAbortException)(ended.Value.Exception)
                End Using

                Using form As New frmExtractAll(), timer As New System.Windows.Forms.Timer() With {.Interval = 50}
                    Dim answers As New Queue(Of DialogResult)({DialogResult.No, DialogResult.Yes})
                    AddHandler timer.Tick, Sub()
                                               For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToList()
                                                   box.DialogResult = answers.Dequeue()
                                               Next
                                           End Sub
                    Dim ctrl = CType(GetType(frmExtractAll).GetField("cntCtrl", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), CvExtractor)
                    waiting.Reached.Reset()
                    ctrl.DataSource = waiting
                    form.Show()
                    Assert.True(waiting.Reached.WaitOne(20000))
                    timer.Start()

                    form.Close()
                    Assert.True(form.Visible)
                    form.Close()
                    Assert.False(form.Visible)
                    Assert.Empty(answers)
                    Assert.NotEqual(0, ctrl.ProcessState And (ThreadState.Stopped Or ThreadState.Aborted))
                End Using
            End Using
        End Sub

        Private Shared Function PumpUntil(done As Func(Of Boolean)) As Boolean
            Dim until = DateTime.Now.AddSeconds(20)
            While Not done() AndAlso DateTime.Now < until
                Application.DoEvents()
                Thread.Sleep(20)
            End While
            Return done()
        End Function

    End Class

End Namespace
