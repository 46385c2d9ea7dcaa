Imports System.IO
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports ElvaRia.Upload.Components
Imports ElvaRia.Upload.Manager
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRia.Stubs.WsAdmin
Imports Microsoft.Win32
Imports Xunit

Namespace UploadManager

    ''' <summary>
    ''' The manager's jobs from their controllers and panels, on the emulated registry, temp files and the
    ''' service-control, wsAdmin and tracks-host stand-ins.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class UploadManagerJobTests
        Private Const HomeKey As String = "SOFTWARE\ElvaRia\ElvaRia Home"
        Private Const ServiceName As String = "ElvaRia Online Upload Service"

        ''' <summary>Runs the controller to its end and gives the event it ended with.</summary>
        Private Shared Function RunController(controller As CvManagerThreadController, parameter As Object) As EventArgs
            Dim ended As EventArgs = Nothing
            Dim onEnd As EventHandler = Sub(s, e) ended = e
            AddHandler controller.ProcedureFinished, onEnd
            AddHandler controller.ProcedureAborted, onEnd
            controller.Start(parameter)
            controller.Wait()
            RemoveHandler controller.ProcedureFinished, onEnd
            RemoveHandler controller.ProcedureAborted, onEnd
            Return ended
        End Function

        Friend Shared Function TempDatabaseFile() As String
            Dim dir = Path.Combine(Path.GetTempPath(), "t038_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Dim file = Path.Combine(dir, "CVDB.mdb")
            System.IO.File.WriteAllText(file, "")
            CvState.GetCurrentState().DatabaseFilePath = file
            Return file
        End Function

        <Fact>
        Public Sub MainWindowBuildsItsServicesAndOneTabPerOption()
            TempDatabaseFile()
            Using form As New SyncManagerForm()
                Assert.NotNull(form.GetServiceInType(Of CvOnlineAccountInfoQuerier)())
                Assert.NotNull(form.GetServiceInType(Of CvServiceController)())
                Assert.NotNull(form.GetServiceInType(Of CvScheduleSettingController)())
                Assert.NotNull(form.GetServiceInType(Of CvLibraryDatabaseChangeMonitor)())
                Assert.Same(form, form.GetServiceInType(Of IRootForm)())
                Dim tabs = form.Controls.Find("pnlContentContainer", True).Cast(Of TabControl)().Single()
                Assert.Equal({"tabPageSummary", "tabPageScheduling", "tabPageConversionQueue"},
                             tabs.TabPages.Cast(Of TabPage)().Select(Function(p) p.Name).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub AccountQueryAtStartAsksTheOnlineServiceAndLeavesAnUnvalidatedAccountClosed()
            Using standIn As New WsAdminStandIn(New WsAdminData(), 28029)
                Using querier As New CvOnlineAccountInfoQuerier()
                    Dim ended = RunController(querier, Nothing)
                    Assert.IsNotType(Of ElvaRiaPackageUtil.CvEventArgs)(ended)
                End Using
                Assert.Contains("ValidateAccountForLibrary", standIn.Calls)
                Assert.False(CvAccountData.OnlineAccount.Exists)
            End Using
        End Sub

        <Fact>
        Public Sub ServiceStatusIsReadAndTheServiceStartedThroughTheServiceManager()
            ServiceControl.ServiceController.Install(ServiceName)
            Try
                Using controller As New CvServiceController()
                    Dim status = DirectCast(RunController(controller, Nothing), CvServiceStatusChangedEventArgs)
                    Assert.Equal(ServiceControllerStatus.Stopped, status.CurrentServiceStatus)

                    status = DirectCast(RunController(controller, ServiceControllerStatus.Running), CvServiceStatusChangedEventArgs)
                    Assert.Equal(ServiceControllerStatus.Running, status.CurrentServiceStatus)
                End Using
                Assert.Equal(ServiceControllerStatus.Running, New ServiceControl.ServiceController(ServiceName).Status)
            Finally
                ServiceControl.ServiceController.Delete(ServiceName)
            End Try
        End Sub

        <Fact>
        Public Sub ServiceNotInstalledGivesNoStatus()
            Using controller As New CvServiceController()
                Dim status = DirectCast(RunController(controller, Nothing), CvServiceStatusChangedEventArgs)
                Assert.Equal(0, CInt(status.CurrentServiceStatus))
            End Using
        End Sub

        <Fact>
        Public Sub TickingARecordForSyncSetsItAndReachesTheJetWrite()
            TempDatabaseFile()
            Dim record As New CvdbRecordWithChapter() With {.ID = 5, .CompressError = True, .Synchronized = False}
            Using controller As New CvContentSyncStatusController(Nothing)
                Dim ended = RunController(controller, New Object() {record, True})
                ' Under Mono the home-status write stops at Jet, which the controller reports.
                Assert.IsType(Of NotImplementedException)(DirectCast(ended, ElvaRiaPackageUtil.CvEventArgs).Exception)
            End Using
            Assert.True(record.Synchronized)
            Assert.False(record.CompressError)
        End Sub

        Friend Shared Sub Click(control As Control)
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
        End Sub

        ''' <summary>Clicks and closes the message box the click shows; gives its caption (Nothing when none).</summary>
        Private Shared Function ClickExpectingMessageBox(control As Control) As String
            Dim caption As String = Nothing
            Using timer As New Timer() With {.Interval = 100}
                AddHandler timer.Tick, Sub()
                                           For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                               caption = f.Text
                                               f.Close()
                                           Next
                                       End Sub
                timer.Start()
                Click(control)
            End Using
            Return caption
        End Function

        <Fact>
        Public Sub EmptyUserNameOrPasswordIsRefused()
            CvAccountData.OnlineAccount.UserName = "kept"
            Using panel As New UserLoginPanel()
                Dim save = panel.Controls.Find("btnSave", True).Single()
                Assert.Equal("ElvaRia Online", ClickExpectingMessageBox(save))
                panel.Controls.Find("txtUserName", True).Single().Text = "someone"
                Assert.Equal("ElvaRia Online", ClickExpectingMessageBox(save))
            End Using
            Assert.Equal("kept", CvAccountData.OnlineAccount.UserName)
        End Sub

        <Fact>
        Public Sub AnUnreachableProxyStopsTheAccountUpdate()
            CvAccountData.OnlineAccount.Proxy = New System.Net.WebProxy("http://127.0.0.1:28038")
            Try
                Using controller As New CvOnlineAccountInfoController()
                    Dim ended = DirectCast(RunController(controller, CvOnlineAccountInfoController.CommandOptions.SaveSettings), ElvaRiaPackageUtil.CvEventArgs)
                    Assert.StartsWith("Unable to connect to the ElvaRia Online remote server.", ended.Exception.Message)
                End Using
            Finally
                CvAccountData.OnlineAccount.Proxy = Nothing
            End Try
        End Sub

        <Fact>
        Public Sub SummaryShowsTheIncompatibleVideosLinkOnlyWhenThereAreSome()
            Using panel As New ElvaRiaOnlineLoginPanel()
                Dim link = panel.Controls.Find("lnkQueuedNotCompatible", True).Single()
                panel.NumberOfVideosQueuedNotCompatibleForUpload = 3
                Assert.Equal("(3 videos are not compatible for upload)", link.Text)
                panel.NumberOfVideosQueuedNotCompatibleForUpload = 0
                Assert.Equal("", link.Text)
            End Using
        End Sub

        <Fact>
        Public Sub PressingAnOptionButtonBeforeAnyIsSelectedSelectsIt()
            Using panel As New SettingSelectionPanelWithImagesLess()
                Dim button = panel.Controls.Find("btnScheduling", True).Single()
                GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(button, {New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)})
                Click(button)
                Assert.Equal(PanelSelectionOptions.Scheduling, panel.SelectedOption)
            End Using
        End Sub

        <Fact>
        Public Sub RecentUploadsStopSearchingWhenTheLibraryCannotBeRead()
            TempDatabaseFile()
            Using form As New Form(), panel As New SyncRecordStatePanel()
                form.Controls.Add(panel)
                form.Show()
                panel.LoadContent()
                Dim table As Object = panel.Controls.Find("tblVideoInfo", True).Single()
                ' Under Mono the library read stops at Jet.
                Assert.True(ElvaRiaTrackingTests.TracksHostScope.WaitUntil(Function() table.NoItemsText = "There are no videos recently uploaded."))
            End Using
        End Sub

        <Fact>
        Public Sub ExportRefusesAMissingDatabase()
            CvState.GetCurrentState().DatabaseFilePath = Path.Combine(Path.GetTempPath(), "t038_none", "CVDB.mdb")
            Using exporter As New CVExcelExporter()
                Assert.Throws(Of FileNotFoundException)(Sub() exporter.ExportHomeLinksToExcel(Path.GetTempFileName()))
            End Using
        End Sub

    End Class

End Namespace
