Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities
Imports Microsoft.Win32
Imports OBLETRA
Imports OBLETRA.Utility
Imports Xunit

Namespace DVRServiceTests

    ''' <summary>
    ''' 044's DVR recording service: its queue, tuner set-up, work threads and, end to end, a recording made by the
    ''' recorder stand-in (stubs/ElvaRiaDVRRecorder) for an item written into a tuner's action file.
    ''' Needs the elvaRia.247/settings section in the test project's App.config.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class RecordingServiceTests

        Private Const DvrKey As String = "SOFTWARE\ElvaRia\ElvaRia DVR"
        Private Const LibraryKey As String = "SOFTWARE\ElvaRia\ElvaRia Library"

        Private Shared Function Iso(t As Date) As String
            Return CV247Utility.Instance.ToDateTimeString_ISO8601(t)
        End Function

        Private Shared Function Item(tuner As Byte, start As Date) As XmlDVREvent.QItem
            Return New XmlDVREvent.QItem With {.TunerFriendlyID = tuner, .Action = TunerActions.START_CAPTURE_SCHEDULE,
                                               .StartTime = Iso(start), .StopTime = Iso(start.AddHours(1))}
        End Function

        Private Shared Function ReadQueue(file As FileInfo) As List(Of XmlDVREvent.QItem)
            Return CV247Utility.Instance.ReadXmlDVREvent(file).Cast(Of XmlDVREvent.QItem)().ToList()
        End Function

        ''' <summary>The stand-in tuners (Source&lt;n&gt; DeviceName) and the capture folder, removed again on Dispose.</summary>
        Private NotInheritable Class DvrRegistry
            Implements IDisposable

            Public Sub New(captureFolder As String, ParamArray tuners As String())
                Clear()
                For i = 0 To tuners.Length - 1
                    Using key = Registry.LocalMachine.CreateSubKey(DvrKey & "\Source" & (i + 1))
                        key.SetValue("DeviceName", tuners(i))
                    End Using
                Next
                Using key = Registry.LocalMachine.CreateSubKey(LibraryKey)
                    key.SetValue(CaptureAndConvert.Constants.REG_CaptureFolder, captureFolder)
                End Using
            End Sub

            Private Shared Sub Clear()
                Registry.LocalMachine.DeleteSubKeyTree(DvrKey, False)
                Using key = Registry.LocalMachine.CreateSubKey(LibraryKey)
                    key.DeleteValue(CaptureAndConvert.Constants.REG_CaptureFolder, False)
                End Using
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Clear()
            End Sub
        End Class

        Private Shared Sub WaitFor(condition As Func(Of Boolean), seconds As Integer, what As String)
            Dim until = Date.Now.AddSeconds(seconds)
            While Not condition()
                If Date.Now > until Then Assert.Fail("Timed out waiting for " & what)
                Thread.Sleep(200)
            End While
        End Sub

        ''' <summary>
        ''' The service starts the recorder from its own folder (OBLETRA.dll's); a test runner that shadow-copies
        ''' the assemblies puts that apart from the build output, so the recorder is installed there as well.
        ''' </summary>
        Private Shared Sub InstallRecorderBesideTheService()
            Dim serviceDir = CV247Utility.Instance.GetDVRServiceDirectoryInfo().FullName
            For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
                Dim target = Path.Combine(serviceDir, Path.GetFileName(file))
                If (file.EndsWith(".dll") OrElse file.EndsWith(".exe")) AndAlso Not System.IO.File.Exists(target) Then System.IO.File.Copy(file, target)
            Next
        End Sub

        <Fact>
        Public Sub ServiceRecordsAnActionFileItemWithTheRecorderThenMarksItFinished()
            InstallRecorderBesideTheService()
            Dim culture = Thread.CurrentThread.CurrentCulture
            ' Once another test has built a SOAP client, Mono's System.Web answers ConfigurationManager and no longer
            ' finds the App.config section: the service's settings are read from that file here, and restored after.
            Dim settingsField = GetType(CV247Settings).GetField("_settings", BindingFlags.NonPublic Or BindingFlags.Static)
            Dim savedSettings = settingsField.GetValue(Nothing)
            Dim config As New Xml.XmlDocument()
            config.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
            settingsField.SetValue(Nothing, New CV247SettingsHandler().Create(Nothing, Nothing, config.SelectSingleNode("configuration/elvaRia.247/settings")))
            Using scope As New OBLETRATests.Scope247(), dvr As New DvrRegistry(Path.Combine(scope.Root, "Captures"), "Stand-in DVB-T Tuner")
                Dim u = CV247Utility.Instance
                Dim services = ServicesManager.Default
                services.Initialize()
                services.OnStart()
                Dim watchDir = u.GetCVDVRFileWatchDirectory().FullName
                Dim actionFile = u.GetWatchXMLQueueDVRAction(watchDir, 1)
                Dim queueFile = u.GetWatchXMLQueueDVREvent(watchDir)
                Try
                    Dim action = u.ReadXmlDVRTunerAction(actionFile)
                    Assert.Equal("Stand-in DVB-T Tuner", action.TunerDisplayName)
                    ' The start that 055's Record now submits.
                    Dim start = u.GetDVRStartActionDateTimeOffset()
                    action.ItemQueue.Add(New TunerConfig.Tuner With {.ID = 1, .Action = TunerActions.START_CAPTURE_MANUAL, .VideoSource = TunerInput.Composite,
                                         .StartTime = Iso(start), .StopTime = Iso(start.AddSeconds(5))})
                    u.WriteXmlDVRTunerAction(action, DVR_STAKEHOLDER.DVR_CLIENT, 1)

                    WaitFor(Function() ReadQueue(queueFile).Count = 1, 30, "the queue item")
                    Dim captureDir = DirectShowUtils.Instance.GetTunerCaptureDiretory(1)
                    WaitFor(Function() captureDir.Exists AndAlso captureDir.GetFiles("T1_*.wtv").Any(Function(f) f.Length > 0), 60, "the recording")
                    WaitFor(Function() ReadQueue(queueFile).Single().Status = ConversionStatus.Finished, 60, "the finished item")
                Finally
                    services.OnEnd()
                    services.Uninitialize()
                    Thread.CurrentThread.CurrentCulture = culture
                    settingsField.SetValue(Nothing, savedSettings)
                End Try
                Dim recorderLog = u.GetDVRServiceLogDirectoryInfo().GetFiles("T1_*_action.log").Single()
                WaitFor(Function() File.ReadAllText(recorderLog.FullName).Contains("Exit."), 10, "the recorder to close")
                Assert.Contains("Command: CVDVR::StopCapture", File.ReadAllText(recorderLog.FullName))
            End Using
        End Sub

        <Fact>
        Public Sub QueueKeepsTunerOrderAndSyncsEachTunerApart()
            Using scope As New OBLETRATests.Scope247()
                Dim file As New FileInfo(Path.Combine(scope.Root, "DVREventQueue.xml"))
                Dim queue As New EventQueue() With {.FileName = file}
                Dim raised As New List(Of RemovedItem)
                AddHandler queue.ItemAdded, Sub(s, e) raised.Add(CType(s, RemovedItem))
                Dim t0 = Date.Now.AddHours(1)

                queue.SyncAndUpdateQueueByTuner(2, {Item(2, t0)})
                queue.SyncAndUpdateQueueByTuner(1, {Item(1, t0.AddHours(2)), Item(1, t0)})
                Assert.Equal({"1:1", "1:2", "2:0"}, ReadQueue(file).Select(Function(q) q.TunerFriendlyID & ":" & q.ID))

                queue.SyncAndUpdateQueueByTuner(1, {Item(1, t0)})
                Assert.Equal({"1:1", "2:0"}, ReadQueue(file).Select(Function(q) q.TunerFriendlyID & ":" & q.ID))
                Assert.True(raised.Last().IsItemRemoved)
                Assert.Equal(1, raised.Last().TunerFriendlyID)

                Dim nextItem = queue.GetNextQueuedItem(1, Nothing, New List(Of DVRWorkThread))
                Assert.Equal(1L, nextItem.ID)
                queue.MarkItemFinished(nextItem, True)
                Assert.Equal(ConversionStatus.Finished, ReadQueue(file).First().Status)
                Assert.Null(queue.GetNextQueuedItem(1, Nothing, New List(Of DVRWorkThread)))
            End Using
        End Sub

        <Fact>
        Public Sub RestartKeepsMissedItemsAsExpiredAndContinuesTheIds()
            Using scope As New OBLETRATests.Scope247()
                Dim file As New FileInfo(Path.Combine(scope.Root, "DVREventQueue.xml"))
                Dim saved As New XmlDVREvent()
                Dim missed = Item(1, Date.Now.AddHours(-1))
                missed.ID = 5
                Dim coming = Item(1, Date.Now.AddHours(1))
                coming.ID = 41
                saved.Add(coming)
                saved.Add(missed)
                CV247Utility.Instance.WriteXmlDVREvent(file, saved)

                Dim queue As New EventQueue() With {.FileName = file}
                Dim woken As RemovedItem = Nothing
                AddHandler queue.ItemAdded, Sub(s, e) woken = CType(s, RemovedItem)
                queue.OnStart()
                Assert.Equal(1, woken.TunerFriendlyID)
                Assert.Equal(New ConversionStatus() {ConversionStatus.Expired, ConversionStatus.Queued}, ReadQueue(file).Select(Function(q) q.Status).ToArray())

                queue.SyncAndUpdateQueueByTuner(2, {Item(2, Date.Now.AddHours(3))})
                Assert.Equal(42L, ReadQueue(file).Last().ID)
            End Using
        End Sub

        <Fact>
        Public Sub RestartKeepsTheSavedQueueWhenWakingItsTunerFails()
            Using scope As New OBLETRATests.Scope247()
                Dim file As New FileInfo(Path.Combine(scope.Root, "DVREventQueue.xml"))
                Dim saved As New XmlDVREvent()
                saved.Add(Item(1, Date.Now.AddHours(1)))
                CV247Utility.Instance.WriteXmlDVREvent(file, saved)

                Dim queue As New EventQueue() With {.FileName = file}
                AddHandler queue.ItemAdded, Sub(s, e) Throw New InvalidOperationException("tuner 1 is not ready")
                queue.OnStart()

                Assert.Single(ReadQueue(file))
                Assert.NotNull(queue.GetNextQueuedItem(1, Nothing, New List(Of DVRWorkThread)))
            End Using
        End Sub

        <Fact>
        Public Sub StartOverCorruptFilesRewritesTheActionFileAndQueuesAnew()
            Using scope As New OBLETRATests.Scope247(), dvr As New DvrRegistry(Path.Combine(scope.Root, "Captures"), "Tuner A")
                Dim u = CV247Utility.Instance
                Dim watchDir = u.GetCVDVRFileWatchDirectory().FullName
                Dim actionFile = u.GetWatchXMLQueueDVRAction(watchDir, 1)
                Dim queueFile = u.GetWatchXMLQueueDVREvent(watchDir)
                Directory.CreateDirectory(watchDir)
                System.IO.File.WriteAllText(actionFile.FullName, "<XmlDVRTunerAction><ItemQueue")
                System.IO.File.WriteAllText(queueFile.FullName, "<DVREventQueue><QItem ID=""x""")
                Dim manager As New TunerManager()
                manager.Initialize()
                Assert.Equal("Tuner A", u.ReadXmlDVRTunerAction(actionFile).TunerDisplayName)
                Dim queue As New EventQueue() With {.FileName = queueFile}
                queue.OnStart()
                queue.SyncAndUpdateQueueByTuner(1, {Item(1, Date.Now.AddHours(1))})
                Assert.Single(ReadQueue(queueFile))
            End Using
        End Sub

        <Fact>
        Public Sub TunerSetUpPrunesSurplusActionFilesAndTheirQueueItems()
            Using scope As New OBLETRATests.Scope247(), dvr As New DvrRegistry(Path.Combine(scope.Root, "Captures"), "Tuner A", "Tuner B")
                Dim u = CV247Utility.Instance
                Dim watchDir = u.GetCVDVRFileWatchDirectory()
                For Each t In New Byte() {1, 2, 3, 5}
                    u.WriteXmlDVRTunerAction(New XmlDVRTunerAction With {.TunerDisplayName = If(t = 1, "Tuner A", "Old tuner")}, DVR_STAKEHOLDER.DVR_SERVICE, t)
                Next
                Dim queue As New XmlDVREvent()
                queue.Add(Item(1, Date.Now.AddHours(1)))
                queue.Add(Item(3, Date.Now.AddHours(1)))
                u.WriteXmlDVREvent(u.GetWatchXMLQueueDVREvent(watchDir.FullName), queue)

                Dim manager As New TunerManager()
                manager.Initialize()

                Assert.Equal({"Tuner A", "Tuner B"}, manager.TunerDevices.Select(Function(d) d.Name))
                ' T3 and T5 are surplus; T2 names another tuner than the one now second.
                Assert.Equal({"T1_action.xml"}, watchDir.GetFiles("T*_action.xml").Select(Function(f) f.Name))
                Assert.Equal({CByte(1)}, ReadQueue(u.GetWatchXMLQueueDVREvent(watchDir.FullName)).Select(Function(q) q.TunerFriendlyID))
                Assert.True(DirectShowUtils.Instance.GetTunerCaptureDiretory(2).Exists)
            End Using
        End Sub

        <Fact>
        Public Sub RecorderReportsSetTheWorkState()
            Using scope As New OBLETRATests.Scope247(), worker As New DVRWorkThread(New XmlDVREvent.QItem With {.TunerFriendlyID = 7, .Action = TunerActions.START_CAPTURE_MANUAL})
                worker.OnReceivePipeMessage("CVDVR::StartManualCaptureDone")
                Assert.Equal(TunerWorkStates.ManualRecording, worker.GetTunerWorkState())
                worker.OnReceivePipeMessage("CVDVR::Failed")
                Assert.Equal(TunerWorkStates.Idle, worker.GetTunerWorkState())

                Dim stateWhenLow As TunerWorkStates = TunerWorkStates.None
                Dim onLow As DVRWorkThread.LowHDSpaceEventHandler = Sub() stateWhenLow = worker.GetTunerWorkState()
                AddHandler DVRWorkThread.LowHDSpace, onLow
                Try
                    worker.OnReceivePipeMessage("CVDVR::LowHDSpace")
                Finally
                    RemoveHandler DVRWorkThread.LowHDSpace, onLow
                End Try
                Assert.Equal(TunerWorkStates.HDDiskSpaceLow, stateWhenLow)
                ' The recorder is then closed on a pool thread; with none running the graph counts as disposed.
                WaitFor(Function() worker.GetTunerWorkState() = TunerWorkStates.CaptureGraphDisposed, 10, "the recorder to be closed")
            End Using
        End Sub

        <Fact>
        Public Sub DisposedWorkerClosesItsJobLog()
            Using scope As New OBLETRATests.Scope247()
                Dim worker As New DVRWorkThread(New XmlDVREvent.QItem With {.TunerFriendlyID = 6, .Action = TunerActions.START_CAPTURE_MANUAL})
                worker.Start()
                Dim logDir = CV247Utility.Instance.GetDVRServiceLogDirectoryInfo()
                WaitFor(Function() logDir.Exists AndAlso logDir.GetFiles("T6_*_action.txt").Any(), 10, "the job log")
                worker.Stop()
                worker.Dispose()
                Trace.WriteLine("Written after the job.")
                Assert.DoesNotContain("Written after the job.", File.ReadAllText(logDir.GetFiles("T6_*_action.txt").Single().FullName))
            End Using
        End Sub

        <Fact>
        Public Sub NoCommandIsSentBeforeTheRecorderAnnouncedItself()
            Dim received As New List(Of String)
            Using scope As New OBLETRATests.Scope247(), recorder As New CVPipeManager("CVDVR_RecordingCMD_T8")
                AddHandler recorder.IPCMsgReceivedEvent, Sub(msg) received.Add(msg)
                recorder.Initialize()
                Using worker As New DVRWorkThread(New XmlDVREvent.QItem With {.TunerFriendlyID = 8})
                    worker.OnReceivePipeMessage("OBLETRA::IPCCreated")
                    worker.UpdateTunerAction(New XmlDVREvent.QItem With {.TunerFriendlyID = 8, .Action = TunerActions.STOP_CURRENT_TUNER_CAPTURE})
                    Thread.Sleep(300)
                    Assert.Empty(received)
                    Assert.Equal(TunerWorkStates.Idle, worker.GetTunerWorkState())
                End Using
                recorder.Stop()
            End Using
        End Sub

        ''' <summary>DetermineRecordFormat (no caller in the part): tuner value over application value over the culture's default.</summary>
        <Fact>
        Public Sub RecordFormatTakesTheTunerValueOverTheApplicationValue()
            Using scope As New OBLETRATests.Scope247(), dvr As New DvrRegistry(Path.GetTempPath()), worker As New DVRWorkThread(New XmlDVREvent.QItem With {.TunerFriendlyID = 9})
                Dim determine = GetType(DVRWorkThread).GetMethod("DetermineRecordFormat", BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim ext = GetType(DVRWorkThread).GetField("_recordFileExt", BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim u = CV247Utility.Instance

                determine.Invoke(worker, Nothing)
                Assert.Equal(u.GetCaptureFileExtension(u.CVCultureInfo.DefaultCaptureFormat), ext.GetValue(worker))
                RegistryEditor.Instance.Write(CaptureAndConvert.Constants.REG_RECORD_FORMAT, "dvr-ms")
                determine.Invoke(worker, Nothing)
                Assert.Equal(CaptureAndConvert.Constants.FILE_EXTENSION_DVRMS, ext.GetValue(worker))
                RegistryEditor.Instance.Write(9, CaptureAndConvert.Constants.REG_RECORD_FORMAT, "wtv")
                determine.Invoke(worker, Nothing)
                Assert.Equal(CaptureAndConvert.Constants.FILE_EXTENSION_WTV, ext.GetValue(worker))
            End Using
        End Sub

    End Class

End Namespace
