Imports System.IO
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Windows.Forms
Imports ElvaRia.Stubs.WsAdmin
Imports ElvaRia.Tracking
Imports ElvaRia.Upload.Components.Data.Schedule
Imports ElvaRia.Upload.Manager
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRia.VisualBasic.Tests.ElvaRiaTrackingTests
Imports Microsoft.Win32
Imports Xunit

Namespace UploadManager

    ''' <summary>
    ''' The main window shown as Driver starts it, with the services of its own CvServiceProvider: the tracks server
    ''' named as in its App.config (here the test's TracksHost), the library database a temp file named under HKLM.
    ''' The tests run alone (tracks-host collection): the remoting client-type entry is process-wide and is taken back
    ''' afterwards. The message boxes the window shows (account query and update errors) are closed.
    ''' </summary>
    <Collection("ElvaRia tracks host")>
    Public Class MainWindowTests
        Implements IDisposable
        Private ReadOnly _database As String
        Private ReadOnly _closer As New Timer() With {.Interval = 100}

        Public Sub New()
            AddHandler _closer.Tick, Sub()
                                         For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                             f.Close()
                                         Next
                                     End Sub
            _closer.Start()
            _database = UploadManagerJobTests.TempDatabaseFile()
            Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
                key.SetValue("DatabasePath", _database)
            End Using
            RemotingConfiguration.RegisterWellKnownClientType(GetType(RemoteTracksManager), TracksHostScope.Url)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _closer.Dispose()
            Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Library")
                key.DeleteValue("DatabasePath", False)
            End Using
            ' Mono keeps the entry in RemotingConfiguration and the redirection of "New" in ActivationServices.
            CType(GetType(RemotingConfiguration).GetField("wellKnownClientEntries", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Hashtable).Remove(GetType(RemoteTracksManager))
            GetType(RemotingConfiguration).Assembly.GetType("System.Runtime.Remoting.Activation.ActivationServices").GetMethod("EnableProxyActivation", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {GetType(RemoteTracksManager), False})
        End Sub

        ''' <summary>Closes the window once its account query and update have ended.</summary>
        Private Shared Sub CloseWhenIdle(form As SyncManagerForm)
            TracksHostScope.WaitUntil(Function() Not form.GetServiceInType(Of CvOnlineAccountInfoQuerier)().Running AndAlso Not form.GetServiceInType(Of CvOnlineAccountInfoController)().Running)
            form.Close()
        End Sub

        ''' <summary>How often the log holds the summary refresh's stop (at Jet).</summary>
        Private Shared Function SummaryRefreshes() As Integer
            Dim log = New ManagerLogger().LogFilePath
            If Not File.Exists(log) Then Return 0
            Using reader As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Return reader.ReadToEnd().Split({"{01B5A37A-701B-4B98-9707-6505482824B7}"}, StringSplitOptions.None).Length - 1
            End Using
        End Function

        <Fact>
        Public Sub MainWindowPaintsAndRefreshesWhenTheDatabaseFileChanges()
            Using form As New SyncManagerForm()
                Dim changed As Boolean = False
                AddHandler form.GetServiceInType(Of CvLibraryDatabaseChangeMonitor)().DataChanged, Sub(s, e) changed = True
                form.Show()
                form.Controls.Find("pnlContentContainer", True).Single().Refresh()
                Assert.True(form.Visible)
                Assert.Equal("Online Sync Manager", form.Text)

                File.AppendAllText(_database, "x")
                Assert.True(TracksHostScope.WaitUntil(Function() changed))
                CloseWhenIdle(form)
            End Using
        End Sub

        <Fact>
        Public Sub ServiceTracksReachTheServicePanelAndQueueChangesRefreshTheSummary()
            Using host As New TracksHostScope("--service"), form As New SyncManagerForm()
                host.Send("ServiceState Uploading 2 videos.")
                form.Show()
                Dim status = form.Controls.Find("lblMessage", True).Single()
                Assert.True(TracksHostScope.WaitUntil(Function() status.Text = "Uploading 2 videos."))
                host.Send("ServiceState Converting 1 video.")
                Assert.True(TracksHostScope.WaitUntil(Function() status.Text = "Converting 1 video."))

                Dim refreshes = SummaryRefreshes()
                host.Send("QueueState")
                Assert.True(TracksHostScope.WaitUntil(Function() SummaryRefreshes() > refreshes))

                host.StopHost()
                Assert.True(TracksHostScope.WaitUntil(Function() status.Text = "ElvaRia Online Upload Service is offline."))
                CloseWhenIdle(form)
            End Using
        End Sub

        <Fact>
        Public Sub ADisposedReceiverIsNotToldThatTheServiceWentOffline()
            Using host As New TracksHostScope("--service"), gone As New ServiceIPC.ServiceStateReceiver(), live As New ServiceIPC.ServiceStateReceiver()
                Dim goneMessages As Integer = 0, liveMessage As String = Nothing
                AddHandler gone.ServiceStateReceived, Sub(s, e) goneMessages += 1
                AddHandler live.ServiceStateReceived, Sub(s, e) liveMessage = e.ServiceState.Message
                ' Connected first, so its manager would be refreshed before the live one's.
                gone.TryConnectToServer()
                live.TryConnectToServer()
                gone.Dispose()
                goneMessages = 0
                host.StopHost()
                Assert.True(TracksHostScope.WaitUntil(Function() liveMessage = "ElvaRia Online Upload Service is offline."))
                Assert.Equal(0, goneMessages)
            End Using
        End Sub

        <Fact>
        Public Sub AccountQueryAtStartPutsTheAccountOnTheDefaultCacheServer()
            Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Home")
                key.DeleteValue("CacheServerAddress", False)
            End Using
            CvAccountData.RefreshData()
            Using standIn As New WsAdminStandIn(New WsAdminData(), 28029), form As New SyncManagerForm()
                form.Show()
                Assert.True(TracksHostScope.WaitUntil(Function() Not String.IsNullOrEmpty(CvAccountData.OnlineAccount.CacheServerAddress)))
                Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\ElvaRia\ElvaRia Home")
                    Assert.Equal(key.GetValue("CacheServerAddress"), CvAccountData.OnlineAccount.CacheServerAddress)
                End Using
                CloseWhenIdle(form)
            End Using
        End Sub

        <Fact>
        Public Sub SchedulePanelListsTheOptionsAndApplyWritesTheSchedule()
            ' The default path (none kept) comes from the entry assembly, which the test host lacks.
            Dim file = Path.Combine(Path.GetTempPath(), "t038_" & Guid.NewGuid().ToString("N") & ".xml")
            ScheduleManager.SetScheduleFilePath(file)
            Dim services As New CvServiceProvider()
            services.InitializeServices()
            Try
                Using form As New Form(), panel As New ScheduleSettingPanel() With {.Services = services.Services}
                    form.Controls.Add(panel)
                    form.Show()
                    UiInvokeExtension.SetBaseForm(form)   ' the panel's window, as the main window sets itself
                    panel.LoadContent()
                    Dim controller = DirectCast(services.GetService(GetType(CvScheduleSettingController)), CvScheduleSettingController)
                    Dim options = DirectCast(panel.Controls.Find("cmbScheduleSelection", True).Single(), ComboBox)
                    ' The options are bound first and the current one selected after: wait for the whole read.
                    Assert.True(TracksHostScope.WaitUntil(Function() options.Items.Count = 5 AndAlso Not controller.Running))
                    options.SelectedValue = PredefinedScheduleOptions.AfterHours
                    UploadManagerJobTests.Click(panel.Controls.Find("btnApply", True).Single())
                    Assert.True(TracksHostScope.WaitUntil(Function() System.IO.File.Exists(file) AndAlso Not controller.Running))
                End Using
                Using manager As New ScheduleManager()
                    Assert.Equal(ScheduleFrequency.Daily, manager.GetScheduleSettings().Frequency)
                End Using
            Finally
                UiInvokeExtension.SetBaseForm(Nothing)
                services.DisposeServices()
                System.IO.File.Delete(file)
                Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\ElvaRia\ElvaRia Home")
                    key.DeleteValue("HomeConfigFile", False)
                End Using
            End Try
        End Sub

    End Class

End Namespace
