Imports System.IO
Imports System.Windows.Forms
Imports DigitalVideoRecorder
Imports OBLETRA
Imports OBLETRA.Utility
Imports Xunit

Namespace DigitalVideoRecorderTests

    ''' <summary>055 (a): the DVR window's start, tuner actions, schedule, folders, devices, disk space and DVD rip.</summary>
    <Collection("ElvaRia registry")>
    Public Class DvrWindowTests

        <Fact>
        Public Sub StartUp_CreatesTheRecordingFolderAndClosesCleanlyAtTheOperatingSystemCheck()
            Using dvr As New DvrScope()
                Directory.Delete(dvr.Capture)
                dvr.Form.Show()
                Assert.True(Directory.Exists(dvr.Capture))
                Assert.Contains(dvr.Boxes, Function(t) t.Contains("does not support current Windows version"))
                Assert.True(dvr.Form.IsDisposed)
            End Using
        End Sub

        <Fact>
        Public Sub ScheduleDialog_QueuesAndSavesTheItemOverAnUnreadableActionFileAndRefusesAnOverlap()
            Using dvr As New DvrScope()
                Dim queue As ActionQueue = ActionQueue.Instance(1)
                queue.FileName = Nothing
                queue.FileName.Directory.Create()
                System.IO.File.WriteAllText(queue.FileName.FullName, "<XmlDVRTunerAction>")
                queue.OnStart()
                Assert.Equal(0, queue.Count)
                Dim dialog As addScheduleItemForManagedCPP = addScheduleItemForManagedCPP.Instance(1)
                dialog.base = CDVRRecordControl.Instance(1)
                Dim start As Date = Date.Today.AddDays(2).AddHours(20)
                dvr.Get(Of ComboBox)("recordModeComboBox", dialog).Items.Add("Composite")
                dvr.Get(Of ComboBox)("recordModeComboBox", dialog).SelectedIndex = 0
                dvr.Get(Of DateTimePicker)("startDateTimePicker", dialog).Value = start
                dvr.Get(Of NumericUpDown)("scheduledStartHourNumericUpDown", dialog).Value = 20
                dvr.Get(Of NumericUpDown)("scheduledStartMinuteNumericUpDown", dialog).Value = 0
                dvr.Get(Of NumericUpDown)("scheduledStopHourNumericUpDown", dialog).Value = 21
                dvr.Get(Of NumericUpDown)("scheduledStopMinuteNumericUpDown", dialog).Value = 0
                dvr.Call("btnOK_Click", {Nothing, EventArgs.Empty}, dialog)
                Dim saved As XmlDVRTunerAction = CV247Utility.Instance.ReadXmlDVRTunerAction(queue.FileName)
                Assert.Equal(start, saved.ItemQueue.Single().StartTimeValue)
                Assert.Equal(TunerActions.Record, saved.ItemQueue.Single().Action)
                dvr.Call("btnOK_Click", {Nothing, EventArgs.Empty}, dialog)
                Assert.Contains(dvr.Boxes, Function(t) t.StartsWith("The selected start and stop time conflict"))
                Assert.Single(CV247Utility.Instance.ReadXmlDVRTunerAction(queue.FileName).ItemQueue)
            End Using
        End Sub

        <Fact>
        Public Sub QueueStart_NumbersNewItemsAboveEveryQueuedItem()
            Using dvr As New DvrScope()
                Dim queue As ActionQueue = ActionQueue.Instance(1)
                queue.FileName = Nothing
                queue.FileName.Directory.Create()
                Dim saved As New XmlDVRTunerAction()
                saved.ItemQueue.Add(New TunerConfig.Tuner With {.ID = 7, .StartTime = CV247Utility.Instance.ToDateTimeString_ISO8601(Date.Today.AddDays(2))})
                saved.ItemQueue.Add(New TunerConfig.Tuner With {.ID = 3, .StartTime = CV247Utility.Instance.ToDateTimeString_ISO8601(Date.Today.AddDays(3))})
                CV247Utility.Instance.WriteXmlDVRTunerAction(saved, DVR_STAKEHOLDER.DVR_SERVICE, 1)
                queue.OnStart()
                Assert.Equal(8, dvr.Get(Of Integer)("ID", queue))
                ' A queue that has handed out ID 255 numbers the next new item 0.
                saved.ItemQueue.Add(New TunerConfig.Tuner With {.ID = 255, .StartTime = CV247Utility.Instance.ToDateTimeString_ISO8601(Date.Today.AddDays(4))})
                CV247Utility.Instance.WriteXmlDVRTunerAction(saved, DVR_STAKEHOLDER.DVR_SERVICE, 1)
                queue.OnStart()
                Dim added As New TunerConfig.Tuner With {.Action = TunerActions.Record, .StartTime = CV247Utility.Instance.ToDateTimeString_ISO8601(Date.Today.AddDays(5))}
                dvr.Call("OnAddTunerAction", {New TunerScheduleItem With {.m_tuner = added, .tunerFriendlyID = 1}, EventArgs.Empty}, queue)
                Assert.Equal(New Byte() {7, 3, 255, 0}, CV247Utility.Instance.ReadXmlDVRTunerAction(queue.FileName).ItemQueue.Select(Function(t) t.ID))
            End Using
        End Sub

        <Fact>
        Public Sub RecordNow_QueuesACaptureStartAndAStopEvenWhenDiskSpaceRunsLow()
            Using dvr As New DvrScope(), host As New Form()
                CV247Utility.Instance.WriteXmlDVRTunerAction(New XmlDVRTunerAction With {.TunerDisplayName = "Colossus2"}, DVR_STAKEHOLDER.DVR_SERVICE, 2)
                Dim control As CDVRRecordControl = CDVRRecordControl.Instance(2)
                Dim queue As ActionQueue = ActionQueue.Instance(2)
                queue.FileName = Nothing
                host.Controls.Add(control)
                host.Show()
                DvrScope.Pump(Function() False, 1)
                dvr.Call("startManualRecordButton_Click", {Nothing, EventArgs.Empty}, control)
                Assert.True(DvrScope.Pump(Function() queue.FileName.Exists AndAlso CV247Utility.Instance.ReadXmlDVRTunerAction(queue.FileName).ItemQueue.Any(Function(t) t.Action = TunerActions.TunerWork_CaptureStartRequested)))
                ' 20 seconds recorded, then the disk runs low.
                control.GetType().GetField("elapsedTimeCounter", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).SetValue(control, 20)
                dvr.Call("OnLowHDSpaceEvent", {0UL}, control)
                dvr.Call("stopManualRecordButton_Click", {Nothing, EventArgs.Empty}, control)
                Assert.True(DvrScope.Pump(Function() CV247Utility.Instance.ReadXmlDVRTunerAction(queue.FileName).ItemQueue.Any(Function(t) t.Action = TunerActions.TunerWork_CaptureStopRequested)))
                host.Controls.Remove(control)
            End Using
        End Sub

        <Fact>
        Public Sub StartUp_ListsTheSchedulesOfAScannedTunerWithoutItsChannelFile()
            Using dvr As New DvrScope(), host As New Form()
                Dim start As Date = Date.Today.AddDays(2).AddHours(20)
                Dim saved As New XmlDVRTunerAction With {.TunerDisplayName = "DVBT_TUNER"}
                saved.ItemQueue.Add(New TunerConfig.Tuner With {.Action = TunerActions.Record, .SubChannel = "BBC ONE", .Frequency = 506000, .ONID = 9018, .TSID = 4164, .SID = 4287,
                                                               .StartTime = CV247Utility.Instance.ToDateTimeString_ISO8601(start), .StopTime = CV247Utility.Instance.ToDateTimeString_ISO8601(start.AddHours(1))})
                CV247Utility.Instance.WriteXmlDVRTunerAction(saved, DVR_STAKEHOLDER.DVR_SERVICE, 4)
                CaptureAndConvert.Utilities.RegistryEditor.Instance.Write(4, "DTTScanned", "1")
                Try
                    Dim control As CDVRRecordControl = CDVRRecordControl.Instance(4)
                    ActionQueue.Instance(4).FileName = Nothing
                    host.Controls.Add(control)
                    host.Show()
                    DvrScope.Pump(Function() control.IsDisposed OrElse dvr.Get(Of ListView)("scheduledItemListView", control).Items.Count = 1, 5)
                    Assert.False(control.IsDisposed)
                    Assert.Single(dvr.Get(Of ListView)("scheduledItemListView", control).Items)
                    host.Controls.Remove(control)
                Finally
                    Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(CaptureAndConvert.Utilities.RegistryEditor.DVR_KEY & "\Source4")
                        key.DeleteValue("DTTScanned", False)
                    End Using
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub StartUp_WaitForTunersEndsOnceEveryTunerHasSignalled()
            Using dvr As New DvrScope()
                Dim watch As Stopwatch = Stopwatch.StartNew()
                Dim tuners As Threading.WaitHandle() = {New Threading.ManualResetEvent(True), New Threading.ManualResetEvent(True)}
                Assert.True(CBool(dvr.Call("WaitAll", {tuners, 10000, True})))
                Assert.True(CBool(dvr.Call("WaitAll", {New Threading.WaitHandle() {}, 10000, True})))
                Assert.True(watch.Elapsed.TotalSeconds < 5, watch.Elapsed.ToString())
            End Using
        End Sub

        <Fact>
        Public Sub ServiceStart_ReportsThatTheServiceStatusCannotBeRead()
            Using dvr As New DvrScope()
                Dim controller As New CDVRServiceController("Checking")
                Assert.False(controller.CheckAndStartDVRRecordingService())
                controller.CloseLoadScreen()
                Assert.Contains(dvr.Boxes, Function(t) t.StartsWith("ElvaRia Digital Video Recorder could not detect ElvaRia DVR Recording Service status."))
            End Using
        End Sub

        <Fact>
        Public Sub MoveRecordingFolder_CopiesClearsAndRegistersTheNewFolder()
            Using dvr As New DvrScope(), form As New CDVRWorkingDirectoryForm()
                Dim target As String = Path.Combine(dvr.Dir, "New")
                Directory.CreateDirectory(Path.Combine(dvr.Capture, "Tuner1"))
                System.IO.File.WriteAllText(Path.Combine(dvr.Capture, "a.wtv"), "a")
                System.IO.File.WriteAllText(Path.Combine(dvr.Capture, "Tuner1", "b.xml"), "b")
                Directory.CreateDirectory(target)
                form.Show()
                dvr.Get(Of FolderBrowserDialog)("FolderBrowserDialog1", form).SelectedPath = target
                dvr.Call("applyBtn_Click", {Nothing, EventArgs.Empty}, form)
                Assert.True(System.IO.File.Exists(Path.Combine(target, "a.wtv")))
                Assert.True(System.IO.File.Exists(Path.Combine(target, "Tuner1", "b.xml")))
                Assert.False(System.IO.File.Exists(Path.Combine(dvr.Capture, "a.wtv")))
                Assert.Equal(Path.GetFullPath(target), CaptureAndConvert.Utilities.DirectShowUtils.Instance.GetFullPathToDefaultCaptureFolder(CaptureAndConvert.ApplicationSource.DigitalVideoRecorder))
                Assert.True(form.isDiskSpaceAvailable(target))
                Assert.False(form.isDiskSpaceAvailable(""))
            End Using
        End Sub

        <Fact>
        Public Sub MoveRecordingFolder_KeepsNestedRecordingsAndOkDoesNotMoveAgain()
            Using dvr As New DvrScope(), form As New CDVRWorkingDirectoryForm()
                Dim target As String = Path.Combine(dvr.Dir, "New")
                Directory.CreateDirectory(Path.Combine(dvr.Capture, "Tuner1", "Week1"))
                System.IO.File.WriteAllText(Path.Combine(dvr.Capture, "Tuner1", "Week1", "c.wtv"), "c")
                Directory.CreateDirectory(target)
                form.Show()
                dvr.Get(Of FolderBrowserDialog)("FolderBrowserDialog1", form).SelectedPath = target
                dvr.Call("applyBtn_Click", {Nothing, EventArgs.Empty}, form)
                dvr.Call("okBtn_Click", {Nothing, EventArgs.Empty}, form)
                Assert.Equal("c", System.IO.File.ReadAllText(Path.Combine(target, "Tuner1", "Week1", "c.wtv")))
                Assert.Single(dvr.Boxes, Function(t) t.StartsWith("Are you sure"))
            End Using
        End Sub

        <Fact>
        Public Sub TunerSettings_SavesTheUncheckedTunerAsDisabledAndReopensTheWindowWithIt()
            Using dvr As New DvrScope(), answer As New Timer() With {.Interval = 50}
                ElvaRia.Components.Configuration.CConfig.DVR.MaxTunersCount = 2
                ElvaRia.Components.Configuration.CConfig.DVR.DisabledTuners = ""
                ElvaRia.Settings.Default("EnableRecorder") = True
                Try
                    CV247Utility.Instance.WriteXmlDVRTunerAction(New XmlDVRTunerAction With {.TunerDisplayName = "Colossus2"}, DVR_STAKEHOLDER.DVR_SERVICE, 1)
                    CV247Utility.Instance.WriteXmlDVRTunerAction(New XmlDVRTunerAction With {.TunerDisplayName = "DVBT_TUNER"}, DVR_STAKEHOLDER.DVR_SERVICE, 2)
                    System.IO.File.WriteAllText(CV247Utility.Instance.GetWatchXMLQueueDVRAction(CV247Utility.Instance.GetCVDVRFileWatchDirectory().FullName, 3).FullName, "<XmlDVRTunerAction>")
                    Dim window As CDVRMultipleCaptureDevices = dvr.Form
                    dvr.Call("GetEnabledTuners", {})
                    AddHandler answer.Tick, Sub()
                                                For Each form In Application.OpenForms.OfType(Of DevicesSettingsForm)().ToList()
                                                    answer.Stop()
                                                    dvr.Get(Of IList(Of CheckBox))("TunerCheckBoxList", form).Where(Function(b) CStr(b.Tag) = "DVBT_TUNER_2").ToList().ForEach(Sub(b) b.Checked = False)
                                                    dvr.Call("OKBtn_Click", {Nothing, EventArgs.Empty}, form)
                                                Next
                                            End Sub
                    answer.Start()
                    dvr.Call("ShowDevicesSettings", {Nothing, EventArgs.Empty})
                    Assert.Equal("DVBT_TUNER_2", ElvaRia.Components.Configuration.CConfig.DVR.DisabledTuners)
                    Assert.True(window.IsDisposed)
                    Assert.False(dvr.Form.IsDisposed)
                    dvr.Call("GetEnabledTuners", {})
                    Assert.Equal(1, dvr.Call("GetNumberOfEnabledTuners", {}))
                Finally
                    ElvaRia.Settings.Default("EnableRecorder") = False
                    ElvaRia.Components.Configuration.CConfig.DVR.DisabledTuners = ""
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub DiskSpaceAndOrphans_ShowTheFreeSpaceAndDeleteFilesWithoutTheirEditFile()
            Using dvr As New DvrScope()
                For Each name In {"kept.wtv", "kept.edit", "orphan.wtv", "orphan.srt", "kept.dvr-ms", "kept.srt", "kept.edit.chapterization.xml", "kept.edit.add", "gone.edit.chapterization.xml"}
                    System.IO.File.WriteAllText(Path.Combine(dvr.Capture, name), "x")
                Next
                dvr.Call("CheckOrphanVideoFiles", {CaptureAndConvert.Constants.FILE_EXTENSION_WTV})
                dvr.Call("CheckOrphanSRTFiles", {})
                dvr.Call("CheckOrphanChapterizationFiles", {})
                Assert.Equal({"kept.dvr-ms", "kept.edit", "kept.edit.add", "kept.edit.chapterization.xml", "kept.srt", "kept.wtv"}, Directory.GetFiles(dvr.Capture).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
                dvr.Form.UpdateLocalSpace()
                Assert.EndsWith(" Available Locally for Recording", dvr.Get(Of Label)("localDiskSpaceLabel").Text)
            End Using
        End Sub

        <Fact>
        Public Sub RipDvd_RipsTheDiscFolderIntoTheEditQueue()
            Using dvr As New DvrScope()
                Dim drives As String = Path.Combine(dvr.Dir, "Drives")
                Directory.CreateDirectory(Path.Combine(drives, "D1"))
                Media.Make(Path.Combine(drives, "MOVIE", "VIDEO_TS", "VTS_01_1.VOB"), "-f vob")
                ElvaRia.DVDRIP.BLL.DeviceOperation.DrivesFolder = drives
                Try
                    Dim handle = dvr.Form.Handle
                    Dim menu As New MenuItem()
                    dvr.Call("GetDVDMenuItem", {menu, EventArgs.Empty})
                    Assert.Equal({False, True}, menu.MenuItems.Cast(Of MenuItem)().Select(Function(m) m.Enabled))
                    dvr.Call("RunDvdRipper", {menu.MenuItems(1), EventArgs.Empty})
                    Dim list = dvr.Get(Of ListView)("step2ListView")
                    Assert.True(DvrScope.Pump(Function() list.Items.Count = 1, 60))
                    Assert.True(System.IO.File.Exists(Path.Combine(dvr.Capture, "MOVIE.mpg")))
                    Assert.True(System.IO.File.Exists(Path.Combine(dvr.Capture, "MOVIE.edit")))
                Finally
                    ElvaRia.DVDRIP.BLL.DeviceOperation.DrivesFolder = Nothing
                End Try
            End Using
        End Sub

    End Class

End Namespace
