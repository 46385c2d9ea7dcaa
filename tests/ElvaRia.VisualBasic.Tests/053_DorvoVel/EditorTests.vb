Imports System.IO
Imports System.Windows.Forms
Imports DorvoVel
Imports DorvoVel.PlayerControl
Imports Xunit

Namespace DorvoVelTests

    ''' <summary>The editor's main form from its start (Xvfb), on a clip and an SRT.</summary>
    <Collection("ElvaRia registry")>
    Public Class EditorTests

        Private Shared ReadOnly TwoCues As String = EditorScope.Cues("00:00:01,000", "00:00:02,000", "one", "00:00:03,000", "00:00:04,000", "two")

        Private Shared Function Pump(done As Func(Of Boolean)) As Boolean
            Dim until As DateTime = DateTime.Now.AddSeconds(10)
            While Not done() AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            Return done()
        End Function

        <Fact>
        Public Sub StartUp_WarnsAboutTheOsFeedsTheSplashLogsAndLoadsTheCues()
            Dim splash As New frmSplash()
            DorvoVel.My.MyProject.Application.SplashScreen = splash
            Try
                Using ed As New EditorScope(TwoCues)
                    Assert.Contains(ed.Boxes, Function(t) t.Contains("does not support current Windows version"))
                    Assert.Equal("Done", splash.Controls.Find("lblMessage", True)(0).Text)
                    Assert.Equal(2, ed.Get(Of DataGridView)("dgvSubtitleItem").Rows.Count)
                    Assert.Equal("one", ed.Row(0).Content)
                    Using log As New StreamReader(New FileStream(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "DorvoVelLog.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        Assert.Contains("Log started.", log.ReadToEnd())
                    End Using
                    ed.Get(Of ToolStripMenuItem)("miHelpAbout").PerformClick()
                    Assert.Equal("ElvaRia Subtitle Creator - " & Path.Combine(ed.Dir, "a.srt"), ed.Form.Text)
                    Assert.Contains("About ElvaRia Subtitle Creator", ed.Boxes)
                End Using
            Finally
                DorvoVel.My.MyProject.Application.SplashScreen = Nothing
                splash.Dispose()
            End Try
        End Sub

        <Fact>
        Public Sub UnhandledError_ShutsDownOnlyWhileThereIsNoMainForm()
            Using ed As New EditorScope(TwoCues)
                Dim app As DorvoVel.My.MyApplication = DorvoVel.My.MyProject.Application
                Dim handler = GetType(DorvoVel.My.MyApplication).GetMethod("OnUnhandledExceptionOccurred", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Dim mainForm = GetType(Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase).GetProperty("MainForm", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Assert.True(CBool(handler.Invoke(app, {Nothing, New Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs(True, New InvalidOperationException("boom"))})))
                mainForm.SetValue(app, ed.Form)
                Assert.False(CBool(handler.Invoke(app, {Nothing, New Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs(True, New InvalidOperationException("boom"))})))
                Assert.Contains(ed.Boxes, Function(t) t.Contains("boom"))
            End Using
        End Sub

        <Fact>
        Public Sub PlayButton_PlaysAndPausesTheMovie()
            Using ed As New EditorScope(TwoCues)
                Assert.Equal(TimeSpan.FromSeconds(5).Ticks, ed.Player.DurationIn100NanoSec, TimeSpan.FromMilliseconds(500).Ticks)
                Dim play As Button = ed.Get(Of Button)("btnPlayOrPause")
                play.PerformClick()
                Assert.Equal(CvPlayer.PlayerState.Playing, ed.Player.State)
                Assert.True(Pump(Function() play.Text = "Pause"))
                play.PerformClick()
                Assert.Equal(CvPlayer.PlayerState.Paused, ed.Player.State)
            End Using
        End Sub

        <Fact>
        Public Sub SpeedAndNavigationForms_SetThePlayerAndTheSettings()
            Using ed As New EditorScope(TwoCues)
                ed.Get(Of ToolStripMenuItem)("miOptionAdjustPlaybackSpeed").PerformClick()
                Dim speed As frmPlayback = ed.Form.OwnedForms.OfType(Of frmPlayback)().Single()
                CType(speed.Controls.Find("numRate", True)(0), NumericUpDown).Value = 150
                Assert.Equal(1.5, ed.Player.PlaybackControl.PlaySpeed.PlaybackRate, 3)

                ed.Get(Of ToolStripMenuItem)("miOptionAdjustNavigationSpeed").PerformClick()
                Dim navigation As frmNavigation = ed.Form.OwnedForms.OfType(Of frmNavigation)().Single()
                Dim accuracy As ComboBox = CType(navigation.Controls.Find("cmbNaviAccuracy", True)(0), ComboBox)
                accuracy.SelectedIndex = accuracy.Items.Count - 1
                Dim chosen As Integer = ed.Player.PlaybackControl.NaviSpeed.NavigationAccuracy
                Assert.Equal(CInt(accuracy.Text), chosen)
                ed.Form.Close()
                Assert.Equal(chosen, DorvoVel.My.MySettings.Default.PlaybackNavigationAccuracy)
            End Using
        End Sub

        <Fact>
        Public Sub PlaybackSpeedBox_AfterAWordIsEntered_ShortcutsStillWork()
            Using ed As New EditorScope(TwoCues)
                Dim speed As ComboBox = ed.Get(Of ComboBox)("cmbPlaybackSpeed")
                speed.Text = "fast"
                ed.Call("cmbPlaybackSpeed_KeyDown", speed, New KeyEventArgs(Keys.Enter))
                ed.Call("DorvoVel_KeyDown", ed.Form, New KeyEventArgs(Keys.Control Or Keys.P))
                Assert.Equal(CvPlayer.PlayerState.Playing, ed.Player.State)
            End Using
        End Sub

        <Fact>
        Public Sub Preferences_TreeOpensThePanelsAndTheTypingDelayIsKept()
            Using ed As New EditorScope(TwoCues)
                ed.Get(Of ToolStripMenuItem)("miFilePreferenceOption").PerformClick()
                Dim prefs As frmPreference = ed.Form.OwnedForms.OfType(Of frmPreference)().Single()
                Dim tree As TreeView = CType(prefs.Controls.Find("tvPreferenceOptions", True)(0), TreeView)
                Assert.Equal({"Navigation", "Playback", "Input Delay"}, tree.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                tree.SelectedNode = tree.Nodes(0).Nodes(2)
                Dim delay As NumericUpDown = CType(prefs.Controls.Find("numInputDelay", True)(0), NumericUpDown)
                delay.Value = -1200
                tree.SelectedNode = tree.Nodes(0).Nodes(1)
                Assert.NotEmpty(prefs.Controls.Find("trkPlaybackRate", True))
                ' Outside -5000..0 the text control keeps its delay.
                Dim text As TextControl.CvTextControl = ed.Get(Of TextControl.CvTextControl)("ctrlText")
                text.InputDelay = 100
                Assert.Equal(-1200D, text.InputDelay)
                ed.Form.Close()
                Assert.Equal(-1200D, DorvoVel.My.MySettings.Default.InputDelay)
            End Using
        End Sub

        <Fact>
        Public Sub RecentMovie_ReopensWithItsSubtitlesAndIsSavedFirst()
            Dim settings As DorvoVel.My.MySettings = DorvoVel.My.MySettings.Default
            Dim other As String = Path.Combine(Path.GetTempPath(), "dv53r_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(other)
            Try
                Dim clip As String = PlayerTests.MakeClip(other)
                System.IO.File.WriteAllText(Path.Combine(other, "b.srt"), EditorScope.Cues("00:00:00,500", "00:00:01,000", "b"))
                settings.OpenedMovies = New Specialized.StringCollection() From {clip}
                settings.OpenedMovieSubtitleFiles = New Specialized.StringCollection() From {Path.Combine(other, "b.srt")}
                Using ed As New EditorScope(TwoCues)
                    Dim recent As ToolStripMenuItem = ed.Get(Of ToolStripMenuItem)("miFileRecentOpenedMovieFiles")
                    recent.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = clip).PerformClick()
                    Assert.Equal(clip, ed.Files.SourceVideoPath)
                    Assert.Equal("b", ed.Row(0).Content)
                    ed.Form.Close()
                End Using
                Assert.Equal(clip, settings.OpenedMovies(0))
                ' Lists of different lengths cannot be paired, so both are dropped.
                settings.OpenedMovieSubtitleFiles.Add("x.srt")
                Using ed As New EditorScope(TwoCues)
                    Assert.Empty(settings.OpenedMovies)
                End Using
            Finally
                settings.OpenedMovies = Nothing
                settings.OpenedMovieSubtitleFiles = Nothing
                Directory.Delete(other, True)
            End Try
        End Sub

        <Fact>
        Public Sub GridEditing_AddsInsertsRetimesRetextsAndRemovesCues()
            Using ed As New EditorScope(TwoCues)
                Dim grid As DataGridView = ed.Get(Of DataGridView)("dgvSubtitleItem")
                ' Add: the start is marked at 2.3 s and the end at 2.8 s (less the typing delay); the cue goes between.
                ed.Get(Of ToolStripMenuItem)("cmsSubtitleItemAdd").PerformClick()
                ed.Player.CurrentPositionIn100NanoSec = TimeSpan.FromSeconds(2.3).Ticks
                ed.Call("InitiateNewSubtitleItem")
                ed.Player.CurrentPositionIn100NanoSec = TimeSpan.FromSeconds(2.8).Ticks
                ed.Get(Of RichTextBox)("txtSubtitleText").Text = "added"
                ed.Call("SaveCurrentNewSubtitleItem")
                Assert.Equal({"one", "added", "two"}, Enumerable.Range(0, 3).Select(Function(i) ed.Row(i).Content).ToArray())
                Assert.Equal(TimeSpan.FromSeconds(2.0).Ticks, ed.Row(1).StartTime)

                ' Insert here: a cue filling the gap before the current one (0 s .. 1 s).
                BindingContext(ed, 0)
                ed.Get(Of ToolStripMenuItem)("cmsSubtitleItemInsert").PerformClick()
                Assert.Equal(4, ed.Data.Rows.Count)
                Assert.Equal(TimeSpan.FromSeconds(1).Ticks, ed.Row(0).EndTime)

                ' Update the end of "one" with the player position: the next cue's start moves with it.
                grid.CurrentCell = grid.Rows(1).Cells(1)
                grid.ClearSelection()
                grid.Rows(1).Selected = True
                ed.Player.CurrentPositionIn100NanoSec = TimeSpan.FromSeconds(2.2).Ticks
                ed.Get(Of ToolStripMenuItem)("cmsSubtitleItemUpdateTimeWithCurrent").PerformClick()
                Assert.Equal(TimeSpan.FromSeconds(2.2).Ticks, ed.Row(1).EndTime)
                Assert.Equal(TimeSpan.FromSeconds(2.2).Ticks, ed.Row(2).StartTime)

                ' Edit the text of the cue in the editor.
                ed.Get(Of RichTextBox)("txtSubtitleText").Tag = ed.Row(3)
                ed.Get(Of RichTextBox)("txtSubtitleText").Text = "second"
                ed.Call("SaveCurrentSubtitleItemContentChange")
                Assert.Equal("second", ed.Row(3).Content)

                ' Remove the selected cue (only while the grid has the focus).
                grid.Focus()
                Assert.True(Pump(Function() grid.Focused))
                grid.ClearSelection()
                grid.Rows(0).Selected = True
                ed.Get(Of ToolStripMenuItem)("cmsSubtitleItemRemove").PerformClick()
                Assert.Equal({"one", "added", "second"}, Enumerable.Range(0, 3).Select(Function(i) ed.Row(i).Content).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub Add_ACueStartingWithAnEarlierOneWhileALaterOneIsCurrent_KeepsTheTimeOrder()
            Using ed As New EditorScope(TwoCues)
                ' "two" is current; the new cue starts at 1 s, as "one" does.
                ed.Get(Of ToolStripMenuItem)("cmsSubtitleItemAdd").PerformClick()
                ed.Player.CurrentPositionIn100NanoSec = TimeSpan.FromSeconds(1.3).Ticks
                ed.Call("InitiateNewSubtitleItem")
                BindingContext(ed, 1)
                ed.Player.CurrentPositionIn100NanoSec = TimeSpan.FromSeconds(1.8).Ticks
                ed.Get(Of RichTextBox)("txtSubtitleText").Text = "added"
                ed.Call("SaveCurrentNewSubtitleItem")
                Assert.Equal({1.0, 1.0, 3.0}, Enumerable.Range(0, 3).Select(Function(i) TimeSpan.FromTicks(ed.Row(i).StartTime).TotalSeconds).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub Remove_TwoAdjacentSelectedCues_RemovesBoth()
            Dim threeCues As String = EditorScope.Cues("00:00:01,000", "00:00:02,000", "one", "00:00:03,000", "00:00:04,000", "two", "00:00:04,500", "00:00:04,800", "three")
            Using ed As New EditorScope(threeCues)
                Dim grid As DataGridView = ed.Get(Of DataGridView)("dgvSubtitleItem")
                grid.Focus()
                Assert.True(Pump(Function() grid.Focused))
                grid.ClearSelection()
                ' "two" first, then "one" above it, as a Ctrl+click upward does.
                grid.Rows(1).Selected = True
                grid.Rows(0).Selected = True
                ed.Get(Of ToolStripMenuItem)("cmsSubtitleItemRemove").PerformClick()
                Assert.Equal({"three"}, Enumerable.Range(0, ed.Data.Rows.Count).Select(Function(i) ed.Row(i).Content).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub TimeBox_TypedMinutesAreKept()
            Using host As New Form()
                Dim box As New TimeSelectionBox()
                host.Controls.Add(box)
                host.Show()
                Dim minutes As MaskedTextBox = CType(box.Controls.Find("txtMinutes", True)(0), MaskedTextBox)
                Dim handler = Function(name As String) GetType(TimeSelectionBox).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                handler("txtMinutes_Enter").Invoke(box, {minutes, EventArgs.Empty})
                minutes.Text = "05"
                handler("txtMinutes_KeyDown").Invoke(box, {minutes, New KeyEventArgs(Keys.Enter)})
                Assert.Equal(TimeSpan.FromMinutes(5), box.Time)
            End Using
        End Sub

        Private Shared Sub BindingContext(ed As EditorScope, position As Integer)
            ed.Form.BindingContext(ed.Get(Of CvSubtitleSet)("dsSubtitle"), "CvSubtitleItem").Position = position
        End Sub

        <Fact>
        Public Sub Conflicts_AreMarkedCountedAndWalked()
            Dim overlapping As String = EditorScope.Cues("00:00:01,000", "00:00:02,000", "a", "00:00:02,500", "00:00:03,500", "b",
                                                         "00:00:03,000", "00:00:04,000", "c", "00:00:04,500", "00:00:04,800", "d")
            Using ed As New EditorScope(overlapping, answer:=DialogResult.Cancel)
                ' Saving marks the conflicting cues and asks first; Cancel leaves the file as it was.
                ed.Row(0).Content = "changed"
                ed.Get(Of ToolStripMenuItem)("miFileSave").PerformClick()
                Assert.Contains(ed.Boxes, Function(t) t.StartsWith("ElvaRia Subtitle Creator detects there is subtitle data conflict"))
                Assert.DoesNotContain("changed", System.IO.File.ReadAllText(ed.Files.SourceSubtitleFilePath))
                ' An end at or before the next start is no overlap; rows without one get an empty state.
                Assert.Equal({"", "Conflict", "Conflict", ""}, Enumerable.Range(0, 4).Select(Function(i) ed.Row(i).ItemState).ToArray())
                Assert.Equal(2, CInt(ed.Call("GetNumberOfConflicts")))
                Assert.Equal("Number of Conflicts: 2", ed.Get(Of Label)("lblNumOfConflicts").Text)
                BindingContext(ed, 0)
                ed.Get(Of Button)("btnNxtConflict").PerformClick()
                Assert.Equal(1, ed.Get(Of DataGridView)("dgvSubtitleItem").SelectedRows(0).Index)
                BindingContext(ed, 3)
                ed.Get(Of Button)("btnPreConflict").PerformClick()
                Assert.Equal(2, ed.Get(Of DataGridView)("dgvSubtitleItem").SelectedRows(0).Index)
            End Using
        End Sub

        <Fact>
        Public Sub AutoSave_IsOfferedOnStartRestoredAndRewrittenAndRemovedOnClose()
            Dim autoSaved As String = EditorScope.Cues("00:00:00,200", "00:00:00,900", "kept", "00:00:01,000", "00:00:02,000", "from last time", "00:00:03,000", "00:00:03,500", "x")
            Using ed As New EditorScope(TwoCues, autoSaved, DialogResult.Yes)
                Assert.Contains(ed.Boxes, Function(t) t.Contains("auto-saved file from last operation"))
                Assert.Equal(3, ed.Data.Rows.Count)
                Assert.Equal("from last time", ed.Row(1).Content)

                ' The minute's timeout writes the data to the auto-save file.
                ed.Row(2).Content = "typed since"
                Dim files As FileController = ed.Files
                Dim timeout As Reflection.MethodInfo = GetType(FileController).GetMethod("WaitForAutoSaveSignalOrTimeout", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                timeout.Invoke(files, {Nothing, True})
                Dim autoSavePath As String = Path.Combine(ed.Dir, EditorScope.AutoSaveName)
                Assert.Contains("typed since", System.IO.File.ReadAllText(autoSavePath))

                ' The timer's thread-pool thread fires while a cell edit is open: the edit is the user's to cancel.
                ed.Row(0).BeginEdit()
                ed.Row(0).Content = "not kept"
                Dim timer As New Threading.Thread(Sub() timeout.Invoke(files, {Nothing, True}))
                timer.Start()
                timer.Join(1000)
                ed.Row(0).CancelEdit()
                Assert.True(Pump(Function() Not timer.IsAlive))
                Assert.Equal("kept", ed.Row(0).Content)
                Assert.DoesNotContain("not kept", System.IO.File.ReadAllText(autoSavePath))
                Assert.NotNull(GetType(FileController).GetField("cntAutoSaveRegWaitHandle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(files))

                ed.Answer = DialogResult.No
                ed.Form.Close()
                Assert.False(System.IO.File.Exists(autoSavePath))
            End Using
        End Sub

    End Class

End Namespace
