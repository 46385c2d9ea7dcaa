' A per-tuner Windows Forms control that turns button clicks, schedule-list edits and queue events
' into tuner actions, and keeps the preview, recording progress and schedule list in step with
' them. Instance hands out one control per tuner id and wires up that tuner's ActionQueue and
' action-file watcher. The constructor creates a background control thread, which the Load handler
' starts. UI code records the wanted action with SetTunerAction and signals _queueEvent; the
' control thread then submits it as a Tuner item through the AddTunerAction event, or renders the
' SBE preview graph. ActionQueue events (failure, schedule start, capture stopped, scan done) come
' back into the control and reset buttons, timers and the combo box. TunerAction under a
' reader-writer lock, the low-disk flag under a shared lock, and the scan flag polled by a
' progress thread are the state shared across threads.
Imports OBLETRA
Imports OBLETRA.Utility
Imports OBLETRA.TunerConfig
Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert.Utilities
Imports Microsoft.Win32
Imports System.Management
Imports System.Runtime.CompilerServices

''' <summary>
''' The UserControl to provide the user interaction with a Tuner object through its GUI.
''' </summary>
Public Class CDVRRecordControl

    'Status: dvb-t channel scan
    Dim _dvbServiceList As List(Of DvbService) = Nothing
    ''' <summary>
    ''' Scan progress figures are kept as display strings. UpdateScanDVBTProgress fills them from
    ''' the progress file, InitDVBTChannelScan resets them to "0", and DrawDVBTTVChannelScanProgress
    ''' pastes them into the preview text.
    ''' </summary>
    Dim numScanedChannels As String = "0"
    Dim scanDonePercentage As String = "0"
    ''' <summary>
    ''' True from InitDVBTChannelScan until FinalizeDVBTChannelScan. While it is set, the preview
    ''' Paint handler draws scan text instead of video and the OnReadScanDVBTProgress thread keeps
    ''' polling; clearing it is what ends that thread's loop.
    ''' </summary>
    Dim scanningDigitalTv As Boolean = False

    ''' <summary>
    ''' Raised by the scan button; the click handler starts nothing itself. A scan begins in
    ''' InitDVBTChannelScan, which is reached here through OnEventDVBTChannelScanInit or, during
    ''' start-up, OnFormLoad.
    ''' </summary>
    Public Event DVBTChannelScanRequest As EventHandler
    ''' <summary>
    ''' Raised after each stop request for a manual or scheduled recording has been sent.
    ''' </summary>
    Public Event EventUpdateLocalSpace As EventHandler
    ''' <summary>
    ''' Raised by SubmitTunerAction, with the TunerScheduleItem wrapping the new Tuner and the tuner
    ''' id as sender and empty EventArgs.
    ''' </summary>
    Public Event AddTunerAction As EventHandler
    ''' <summary>
    ''' Raised by SetTooltip with the tuner id and the new text, so each change to the preview
    ''' tooltip is reported outward.
    ''' </summary>
    Public Event OnTooltipContentUpdate As TooltipContentUpdateHandler

    ''' <summary>
    ''' Raised once from OnFormLoad, with the tuner id (a Byte) as sender and Nothing as arguments,
    ''' after the input list is loaded and before the schedule list is filled.
    ''' </summary>
    Public Event OnTunerActionQueueStarted As EventHandler

    'Status: recording progress
    Dim recordingProgressUpdateTimer As Threading.Timer
    ''' <summary>
    ''' Counts manualRecordingTimer ticks and is read as seconds. StopManualCapture refuses to stop
    ''' below 15, and the tick handler stops the recording at elapsedTimeTarget. The
    ''' scheduled-recording paths only reset it to 0.
    ''' </summary>
    Dim elapsedTimeCounter As Integer = 0
    ''' <summary>
    ''' Set to 86400 by StartManualCapture, so a manual recording stops after 86400 counted ticks,
    ''' which the log reports as 24 hours.
    ''' </summary>
    Dim elapsedTimeTarget As Integer = 0

    'status: schedule context menu
    Public scheduleContextMenu As ContextMenu
    ''' <summary>
    ''' The two menus are swapped on the schedule list. AddScheduleItemToListView sets the full one
    ''' (add and remove) once any row exists; populateScheduleListView sets the add-only one when
    ''' the queue is empty.
    ''' </summary>
    Public emptyScheduleContextMenu As ContextMenu
    Dim nextScheduledRecordingStart As DateTime


    Dim rwLock As Threading.ReaderWriterLock

    ''' <summary>
    ''' Sub-channel name of the last rendered tuner. OnRenderSBESource sets it, and it is passed to
    ''' the new-schedule form as that form's channel.
    ''' </summary>
    Dim previewChannel As String
    Private _attemptedCaptureFileName As String


    ''' <summary>
    ''' Preview graph built by OnRenderSBESource. Every rebuild goes through DisposeSBERenderGraph
    ''' first, so at most one graph is held at a time; Nothing means the panel shows no video.
    ''' </summary>
    Private timeShiftSourceGraph As CaptureGraph = Nothing


    ''' <summary>
    ''' One-based tuner number, from 1 up to CV247Constants.CVDVR_MAX_SUPPORT_TUNERS. It indexes
    ''' _instance at position minus one and is passed to every per-tuner singleton and log line.
    ''' </summary>
    Private _TunerFriendlyID As Byte
    Public Property TunerFriendlyID() As Byte
        Get
            Return _TunerFriendlyID
        End Get
        Set(ByVal value As Byte)
            _TunerFriendlyID = value
        End Set
    End Property

    ''' <summary>
    ''' Shared across all tuners: one slot per tuner id. Instance fills each slot on first use, and
    ''' the Disposed handler clears it.
    ''' </summary>
    Private Shared _instance As IList(Of CDVRRecordControl)
    ''' <summary>
    ''' Auto-reset, so each Set releases one WaitOne of the control thread. Several Sets made while
    ''' that thread is busy collapse into a single wake-up, and the thread then sees only the latest
    ''' TunerAction.
    ''' </summary>
    Protected _queueEvent As New System.Threading.AutoResetEvent(False)
    ''' <summary>
    ''' Created in the constructor but started by the Load handler. Because it is a background
    ''' thread, it does not keep the process alive.
    ''' </summary>
    Protected _controlThread As System.Threading.Thread

    ''' <summary>
    ''' Name of the profile the preview graph opens. OnValidSBEProfileUpdated stores it, and
    ''' OnRenderSBESource joins it to the tuner's capture directory. An empty name means no valid
    ''' profile, and IsValidSBEProfile rejects it.
    ''' </summary>
    Private Property SBEProfile As String = String.Empty
    ''' <summary>
    ''' Current request for the control thread; TunerWork_Unknown means idle. Writes go through
    ''' SetTunerAction under TunerActionRWLock, and most reads go through GetTunerAction.
    ''' </summary>
    Private Property TunerAction As TunerActions = TunerActions.TunerWork_Unknown
    ''' <summary>
    ''' Tuning target of the current input. Nothing stands for the composite (external) input, as
    ''' IsExternalInput shows; a DvbService means a DVB-T channel whose IDs the Get...Id functions
    ''' read.
    ''' </summary>
    Private Property DVBParam As ICVTunerInput = Nothing
    ''' <summary>
    ''' Entries shown in the tuner combo box, with the composite input first when supported.
    ''' GetDVBChannel searches this list, so OnFormLoad must have set it before that lookup runs.
    ''' </summary>
    Private Property DVBChannelList As List(Of ChannelToVideoInputMap)

    ''' <summary>
    ''' Warning text shown over the preview when the stored tuning file lacks logical channel
    ''' numbers. An empty string means no warning; InitDVBTChannelScan clears it when a new scan
    ''' starts.
    ''' </summary>
    Private legacyTuningXmlFileMsg As String = String.Empty
    ''' <summary>
    ''' Guards TunerAction between the UI thread, the control thread and event callbacks. Both
    ''' acquire calls time out after 10 seconds.
    ''' </summary>
    Private TunerActionRWLock As New Threading.ReaderWriterLock()

    ''' <summary>
    ''' Ids outside 1..CVDVR_MAX_SUPPORT_TUNERS are clamped rather than rejected, so id 0 yields
    ''' tuner 1's control. The list is built with six empty slots, and each slot is filled on its
    ''' first request, which also starts that tuner's action-file watcher and prepares its
    ''' ActionQueue. Later calls return the same object.
    ''' </summary>
    Public Shared Function Instance(ByVal tunerFriendlyID As Byte) As CDVRRecordControl
        If (tunerFriendlyID > CV247Constants.CVDVR_MAX_SUPPORT_TUNERS) Then
            tunerFriendlyID = CV247Constants.CVDVR_MAX_SUPPORT_TUNERS
        ElseIf (tunerFriendlyID < 1) Then
            tunerFriendlyID = 1
        End If
        If IsNothing(_instance) Then
            _instance = New List(Of CDVRRecordControl)(6)
            ' Six slots, indexed by tuner id minus one.
            For i As Integer = 0 To 5
                _instance.Add(Nothing)
            Next
        End If
        ' Only the first request for a slot runs this block. The watcher is started and the
        ' queue's controller events are enabled before Initialize is called on the queue.
        If IsNothing(_instance(tunerFriendlyID - 1)) Then
            _instance(tunerFriendlyID - 1) = New CDVRRecordControl(tunerFriendlyID)
            DVRActionFileWatcher.Instance(tunerFriendlyID).Initialize()
            DVRActionFileWatcher.Instance(tunerFriendlyID).OnStart()
            ActionQueue.Instance(tunerFriendlyID).SetDVRControllerEvents(tunerFriendlyID, True)
            ActionQueue.Instance(tunerFriendlyID).Initialize()      'It must execute after the initialiazation of the constructor above, so registery can be written into a file.
        End If
        Return _instance.Item(tunerFriendlyID - 1)
    End Function

    ''' <summary>
    ''' Subscribes or unsubscribes the five ActionQueue events of this tuner to the handlers on the
    ''' control that Instance returns for TunerFriendlyID. AddHandler adds a new subscription on
    ''' every True call, so True and False calls must come in pairs, or handlers run more than once
    ''' per event.
    ''' </summary>
    Public Sub SetActionQueueEvents(ByVal m_tunerFriendlyID As Byte, ByVal enable As Boolean)
        If enable Then
            AddHandler ActionQueue.Instance(TunerFriendlyID).UpdateValidSBEProfile, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnValidSBEProfileUpdated
            AddHandler ActionQueue.Instance(TunerFriendlyID).ActionItemFailed, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnActionItemFailed
            AddHandler ActionQueue.Instance(TunerFriendlyID).ScheduleItemInitialized, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnScheduleItemInitialized
            AddHandler ActionQueue.Instance(TunerFriendlyID).AddedCaptureItem, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnAddStep2Item
            AddHandler ActionQueue.Instance(TunerFriendlyID).ActionItemScanDVBTDone, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnActionItemScanDVBTDone
        Else
            RemoveHandler ActionQueue.Instance(TunerFriendlyID).UpdateValidSBEProfile, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnValidSBEProfileUpdated
            RemoveHandler ActionQueue.Instance(TunerFriendlyID).ActionItemFailed, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnActionItemFailed
            RemoveHandler ActionQueue.Instance(TunerFriendlyID).ScheduleItemInitialized, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnScheduleItemInitialized
            RemoveHandler ActionQueue.Instance(TunerFriendlyID).AddedCaptureItem, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnAddStep2Item
            RemoveHandler ActionQueue.Instance(TunerFriendlyID).ActionItemScanDVBTDone, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnActionItemScanDVBTDone
        End If
    End Sub

    ''' <summary>
    ''' Routes the per-tuner schedule form's AddTunerAction event into OnAddScheduleItem, which adds
    ''' the new row to the list. True adds the handler and False removes it; repeated True calls add
    ''' duplicate subscriptions.
    ''' </summary>
    Public Sub SetScheduleItemManagerEvents(ByVal m_tunerFriendlyID As Byte, ByVal enable As Boolean)
        If enable Then
            AddHandler addScheduleItemForManagedCPP.Instance(TunerFriendlyID).AddTunerAction, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnAddScheduleItem
        Else
            RemoveHandler addScheduleItemForManagedCPP.Instance(TunerFriendlyID).AddTunerAction, AddressOf CDVRRecordControl.Instance(TunerFriendlyID).OnAddScheduleItem
        End If
    End Sub

    ''' <summary>
    ''' Initialize the UserControl class with the specified tuner.
    ''' </summary>
    ''' <remarks>To be called by the application to initialize an instance of a DVRTunerControl.</remarks>
    Protected Sub New(ByVal m_tunerFriendlyID As Byte)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Reached only through Instance, since the constructor is protected. On small-screen
        ' layouts the control sizes itself to its content, uses a smaller font and stretches the
        ' start-time column across the list.
        If CV247Utility.Instance().IsSmallScreenDVR() Then
            Me.AutoSize = True
            Me.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
            Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            startDateTimeColumnHeader.Width = scheduledItemListView.Width - 10
        End If

        ' Add any initialization after the InitializeComponent() call.
        TunerFriendlyID = m_tunerFriendlyID

        tunerInputComboBoxUC.TunerFriendlyID = m_tunerFriendlyID
        ' The handlers on CDVRMultipleCaptureDevices are attached through the type name, so every
        ' tuner's control subscribes to the same low-disk and scan-init events.
        AddHandler tunerInputComboBoxUC.TunerComboBoxAccessDenied, AddressOf OnTunerComboBoxAccessDenied

        AddHandler CDVRMultipleCaptureDevices.LowHDSpaceEvent, AddressOf OnLowHDSpaceEvent
        AddHandler CDVRMultipleCaptureDevices.DVBTChannelScanInit, AddressOf OnEventDVBTChannelScanInit

        muteSoundCheckBox.Visible = True
        muteLabel.Visible = True

        ' The full menu serves a populated list; the add-only menu is used when the list is empty,
        ' where removal has nothing to act on.
        scheduleContextMenu = New ContextMenu()
        scheduleContextMenu.MenuItems.Add("Add Schedule Item", New EventHandler(AddressOf addScheduleItem))
        scheduleContextMenu.MenuItems.Add("Remove Schedule Item", New EventHandler(AddressOf removeScheduleItem))
        emptyScheduleContextMenu = New ContextMenu()
        emptyScheduleContextMenu.MenuItems.Add("Add Schedule Item", New EventHandler(AddressOf addScheduleItem))

        previewChannel = String.Empty

        ' The thread runs ControlThreadStart, which blocks on _queueEvent between actions. It is
        ' not started until the Load handler runs.
        _controlThread = Utilities.ThreadFactory.CreateThread(AddressOf ControlThreadStart)
        _controlThread.Name = "TunerController main thread"
        _controlThread.IsBackground = True

        ' Each custom button copies its designer text into TextToDraw and gets the same enabled
        ' and disabled images before SetButtonColors applies them.
        startManualRecordButton.TextToDraw = startManualRecordButton.Text
        startManualRecordButton.BackgroundImageEnabled = My.Resources.button_136x24
        startManualRecordButton.BackgroundImageDisabled = My.Resources.button_136x24disabled
        startManualRecordButton.SetButtonColors()

        stopManualRecordButton.TextToDraw = stopManualRecordButton.Text
        stopManualRecordButton.BackgroundImageEnabled = My.Resources.button_136x24
        stopManualRecordButton.BackgroundImageDisabled = My.Resources.button_136x24disabled
        stopManualRecordButton.SetButtonColors()

        stopScheduledRecordingButton.TextToDraw = stopScheduledRecordingButton.Text
        stopScheduledRecordingButton.BackgroundImageEnabled = My.Resources.button_136x24
        stopScheduledRecordingButton.BackgroundImageDisabled = My.Resources.button_136x24disabled
        stopScheduledRecordingButton.SetButtonColors()

        newScheduleItemButton.TextToDraw = newScheduleItemButton.Text
        newScheduleItemButton.BackgroundImageEnabled = My.Resources.button_136x24
        newScheduleItemButton.BackgroundImageDisabled = My.Resources.button_136x24disabled
        newScheduleItemButton.SetButtonColors()

        dvbtChannelScanButton.TextToDraw = dvbtChannelScanButton.Text
        dvbtChannelScanButton.BackgroundImageEnabled = My.Resources.button_136x24
        dvbtChannelScanButton.BackgroundImageDisabled = My.Resources.button_136x24disabled
        dvbtChannelScanButton.SetButtonColors()

        sbeRenderRefreshButton.TextToDraw = sbeRenderRefreshButton.Text
        sbeRenderRefreshButton.BackgroundImageEnabled = My.Resources.button_136x24
        sbeRenderRefreshButton.BackgroundImageDisabled = My.Resources.button_136x24disabled
        sbeRenderRefreshButton.SetButtonColors()
    End Sub

    ''' <summary>
    ''' DVB-T Freeview Channel Scan button clicked event.
    ''' </summary>
    Private Sub dvbtChannelScanButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dvbtChannelScanButton.Click
        ' Only raises the request; the scan checks and start-up happen in InitDVBTChannelScan.
        RaiseEvent DVBTChannelScanRequest(Me, EventArgs.Empty)
    End Sub

    Private Sub sbeRenderRefreshButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sbeRenderRefreshButton.Click
        ' Manual refresh: shows a message box when the preview cannot be rebuilt, instead of
        ' writing to the status line.
        RefreshSBE(True, False)
    End Sub

#Region "CDVRRecordControl properties"

    ''' <summary>
    ''' Undoes what Instance set up. It turns off the queue's controller events, disposes the
    ''' watcher and the queue, and frees the slot, so the next Instance call for this id builds a
    ''' new control.
    ''' </summary>
    Private Sub CDVRRecordControl_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ActionQueue.Instance(TunerFriendlyID).SetDVRControllerEvents(TunerFriendlyID, False)
        DVRActionFileWatcher.Instance(TunerFriendlyID).Dispose()
        ActionQueue.Instance(TunerFriendlyID).Dispose()
        If Not IsNothing(_instance) AndAlso Not IsNothing(_instance(TunerFriendlyID - 1)) Then
            _instance(TunerFriendlyID - 1) = Nothing
        End If
    End Sub

    Private Sub CDVRRecordControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The control thread is started only while still unstarted, so a second Load does not
            ' throw. The slower start-up work in OnFormLoad is queued to a worker thread, so the
            ' control can paint meanwhile.
            LnLog("Form_load")
            UpdateTunerStatusMsg("Ready ...")
            If CBool(_controlThread.ThreadState And Threading.ThreadState.Unstarted) Then _
                _controlThread.Start()
            Utilities.ThreadFactory.QueueUserWorkItem(AddressOf OnFormLoad)
            LogLn("Form_load DONE.")
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    Private Sub CDVRRecordControl_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        ' A disabled control hides the preview and drops the schedule context menu, so no schedule
        ' edit can start from the menu while disabled.
        Me.PreviewHost.Visible = Me.Enabled
        If Not Me.Enabled Then
            Me.scheduledItemListView.ContextMenu = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Button path: StartManualCapture(True) runs the busy, schedule and disk checks and signals
    ''' the capture request.
    ''' </summary>
    Private Sub startManualRecordButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles startManualRecordButton.Click
        StartManualCapture(True)
    End Sub

    ''' <summary>
    ''' Synchronized locks on this control instance, so two stop clicks on the same control are
    ''' handled one after the other.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Sub stopManualRecordButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles stopManualRecordButton.Click
        StopManualCapture(True)
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        ' Hooks session-switch notices and the WMI process watchers once the window exists. Any
        ' failure there is swallowed, so the base handler still runs and the control works without
        ' them.
        Try
            AddHandler SystemEvents.SessionSwitch, AddressOf Me.SystemEvents_SessionSwitch
            RegisterWindowsProcessInstanceEvent()
        Catch
        Finally
            MyBase.OnHandleCreated(e)
        End Try
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As System.EventArgs)
        ' SystemEvents.SessionSwitch is a static event, so the handler must be removed here, or
        ' the static event keeps this control referenced after its handle is gone. The WMI
        ' watchers are stopped, unhooked and disposed in the same way.
        RemoveHandler SystemEvents.SessionSwitch, AddressOf Me.SystemEvents_SessionSwitch
        If Not IsNothing(WMIStartWatcher) Then
            WMIStartWatcher.Stop()
            RemoveHandler WMIStartWatcher.EventArrived, AddressOf Me.OnStartEventArrived
            WMIStartWatcher.Dispose()
            WMIStartWatcher = Nothing
        End If
        If Not IsNothing(WMIStopWatcher) Then
            WMIStopWatcher.Stop()
            RemoveHandler WMIStopWatcher.EventArrived, AddressOf Me.OnStopEventArrived
            WMIStopWatcher.Dispose()
            WMIStopWatcher = Nothing
        End If
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub CDVRRecordControl_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' The rescan warning is painted straight onto the panel rather than in the Paint handler,
        ' so it is drawn again whenever the control becomes visible.
        If Me.Visible AndAlso Not legacyTuningXmlFileMsg.Equals(String.Empty) Then
            DrawRescanWarningMsg()
        End If
    End Sub

    ''' <summary>
    ''' Runs on its own thread, which InitDVBTChannelScan starts with a boxed Boolean. When a reset
    ''' is asked for, it writes a zero progress file, repaints and waits six seconds. It then reads
    ''' the progress file every two seconds until FinalizeDVBTChannelScan clears scanningDigitalTv.
    ''' </summary>
    Private Sub OnReadScanDVBTProgress(ByVal resetScanProgress As Object)
        Try
            UpdateTunerStatusMsg(String.Format("Scan {0} ...", "Freeview (DVBT)"))
            If CBool(resetScanProgress) Then
                CV247Utility.Instance().WriteXmlDVRScanDVBTProgress(TunerFriendlyID, New XmlDVRScanDVBTProgress() With {.ScanProgress = 0, .NumberOfChannelsFound = 0})
                Me.previewPanel.Invalidate()
                Threading.Thread.Sleep(6000)
            End If
            While (scanningDigitalTv)   'do not use a thread here. it brings instable progress count. 
                UpdateScanDVBTProgress()
                Threading.Thread.Sleep(2000)
            End While
            LogLn("OnReadScanDVBTProgress done.")
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ' This code fires *after* the basic Form_load event above.
    Private Sub OnFormLoad()
        ' Second stage of start-up, on a worker thread after a short pause. It applies the default
        ' mute, starts the ActionQueue, loads channels and the input list, and fills the schedule
        ' list. It then either resumes a tuner that already holds a valid SBE profile or picks up
        ' a pending scan. Any other exception shows a fatal message, and the control disposes
        ' itself.
        Try
            LnLog("OnFormLoad...")
            System.Threading.Thread.Sleep(200)

            'set Mute sound value based on the registry value
            CV247Utility.Instance().UpdateComponentCheckBoxChecked(muteSoundCheckBox, IsDVRSoundMuteByDefault())
            ' The queue must be started before anything below asks it for scheduled or tuned
            ' items.
            ActionQueue.Instance(TunerFriendlyID).OnStart()

            ' The Finally below loads the input list and raises OnTunerActionQueueStarted even
            ' when channel info cannot be read. Start-up then continues without DVB-T channels.
            Try
                ' GetDigitalTvChannelInfoList fills _dvbServiceList, which GetCaptureInputItemList
                ' reads in the Finally below.
                If IsTunerSupportDVBTTV() Then
                    If Not GetDigitalTvChannelInfoList() Then
                        Log("No DVB-T channel info is available.")
                    End If
                End If
            Finally
                Me.DVBChannelList = GetCaptureInputItemList()    'Must execute before updating scan UI. Add tuner input list to UI. 
                RaiseEvent OnTunerActionQueueStarted(TunerFriendlyID, Nothing)   'must execute before updating UI controls
                If Not IsTunerSupportDVBTTV() Then
                    UpdateComponentEnabled(dvbtChannelScanButton, False)
                End If
            End Try

            ' populate schedule table
            populateScheduleListView()

            ' A Tuner that already holds a valid SBE profile means a channel was already tuned.
            ' The combo box is moved to that channel, and OnValidSBEProfileUpdated then requests a
            ' preview render for it.
            Dim tunedTuner As Tuner = ActionQueue.Instance(TunerFriendlyID).GetItemWithValidSBEProfile()
            If Not IsNothing(tunedTuner) Then
                Dim itemToSelect As TunerComboBoxItem = GetDVBChannel(0, tunedTuner.Frequency, tunedTuner.ONID, tunedTuner.TSID, tunedTuner.SID, TunerActions.TunerWork_PreviewStartRequested)
                If Not IsNothing(itemToSelect) Then
                    tunerInputComboBoxUC.SelectTunerInput(itemToSelect, False)    'note that it does not set current tuner state.
                    Dim scheduleItem As New TunerScheduleItem() With {.m_tuner = tunedTuner, .tunerFriendlyID = TunerFriendlyID}
                    OnValidSBEProfileUpdated(scheduleItem, EventArgs.Empty)
                    UpdateComponentEnabled(dvbtChannelScanButton, True)
                End If
            Else
                ' With no tuned item, the manual buttons stay disabled. A scan still in progress
                ' (a queued scan item plus a readable progress file) is picked up without
                ' resetting its progress.
                UpdateManualRecordingGroupBox(False)
                If IsTunerScanningDVBTChannel() Then
                    InitDVBTChannelScan(False)
                End If
            End If

            ' Checks the tuning file. If no network in the file has a first service with a logical
            ' channel number above 0, the rescan warning is shown. Example: every network's first
            ' service at LCN 0 gives the warning, while one network whose first service has LCN 1
            ' suppresses it.
            If IsDTTChannleScanned(TunerFriendlyID) Then
                Try
                    Dim freeViewFileinfo As IO.FileInfo = DirectShowUtils.Instance().GetFreeViewXMLFileInfo(CaptureAndConvert.ApplicationSource.DVR, TunerFriendlyID)
                    If freeViewFileinfo.Exists Then
                        LnLog("Found " & freeViewFileinfo.FullName & ". Checking if it is corrupted...")
                        Dim networkList As List(Of DvbNetwork) = CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetDVBNetworkList(freeViewFileinfo.FullName, False)
                        If Not IsNothing(networkList) Then
                            If IsNothing(networkList.Find(Function(p1) Not IsNothing(p1) AndAlso p1.DvbServices.Count > 0 AndAlso p1.DvbServices(0).LCN > 0)) Then
                                legacyTuningXmlFileMsg = String.Format("Please rescan channels to enable access to new {0} channels.", "Freeview (DVBT)")
                                DrawRescanWarningMsg()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    LogException(ex)
                End Try
            End If
            Dim tune1 As String = String.Empty
            Dim tune2 As String = String.Empty
            ' Only the disk-space check is asked for here; a shortage is shown in the status line
            ' without a dialog.
            If Not ContinueToTune(False, False, True, tune1, tune2) Then
                Log(tune1)
                UpdateTunerStatusMsg(tune1)
            End If


            LogLn("OnFormLoad DONE")
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            ' Fatal start-up path: the message is system-modal, after which the control disposes
            ' itself and is disabled.
            MsgBox("The ElvaRia Digital Video Recorder encountered a fatal error whilst starting running." & _
                   vbNewLine + vbNewLine + _
                   "Please restart ElvaRia Digital Video Recorder and try again." & vbNewLine + vbNewLine + ex.ToString, _
                   MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, _
                   Me.Text)
            MyBase.Dispose()
            Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' A scan request arriving through the shared CDVRMultipleCaptureDevices event starts a scan
    ''' with fresh progress figures and dialog messages.
    ''' </summary>
    Public Sub OnEventDVBTChannelScanInit(ByVal sender As Object, ByVal e As EventArgs)
        InitDVBTChannelScan(True)
    End Sub
    ''' <summary>
    ''' Shows or hides the stop button for scheduled recordings through the utility helpers, then
    ''' refreshes its group box.
    ''' </summary>
    Private Sub SetScheduledRecordignBtnVisible(ByVal value As Boolean)
        CV247Utility.Instance().UpdateComponentVisible(stopScheduledRecordingButton, value)
        CV247Utility.Instance().UpdateComponentRefresh(scheduledRecordingGroupBox)
    End Sub

    ''' <summary>
    ''' Splits a second count into hours, minutes and seconds. Example: 3725 gives ss = 5, mm =
    ''' (3720 / 60) Mod 60 = 2, and hh = (62 - 2) / 60 = 1, shown as 01, 02 and 05. Hours are not
    ''' wrapped, so 90000 seconds shows 25 hours. The divisions are exact, so converting back to
    ''' Integer does not round.
    ''' </summary>
    Private Sub SetProgressLimitLabel(ByVal seconds As Integer)
        Dim ss As Integer = seconds Mod 60
        Dim mm As Integer = ((seconds - ss) / 60) Mod 60
        Dim hh As Integer = ((((seconds - ss) / 60) - mm) / 60)
        SetProgressLimitLabel(hh, mm, ss)
    End Sub

    ''' <summary>
    ''' Makes all seven limit labels visible and writes each part left-padded to two digits, so 5
    ''' becomes 05, then repaints the preview host.
    ''' </summary>
    Private Sub SetProgressLimitLabel(ByVal hh As Integer, ByVal mm As Integer, ByVal ss As Integer)
        CV247Utility.Instance().UpdateComponentVisible(progressHourLimitLabel, True)
        CV247Utility.Instance().UpdateComponentVisible(progressMinuteLimitLabel, True)
        CV247Utility.Instance().UpdateComponentVisible(progressSecondLimitLabel, True)
        CV247Utility.Instance().UpdateComponentVisible(minuteLimitUnitLabel, True)
        CV247Utility.Instance().UpdateComponentVisible(hourLimitUnitLabel, True)
        CV247Utility.Instance().UpdateComponentVisible(secondLimitUnitLabel, True)
        CV247Utility.Instance().UpdateComponentVisible(slashLabel, True)

        UpdateComponentText(progressSecondLimitLabel, ss.ToString.PadLeft(2, "0"c))
        UpdateComponentText(progressMinuteLimitLabel, mm.ToString.PadLeft(2, "0"c))
        UpdateComponentText(progressHourLimitLabel, hh.ToString.PadLeft(2, "0"c))
        CV247Utility.Instance().UpdateComponentRefresh(PreviewHost)
    End Sub

    Public Sub checkRecording()
    End Sub

    ''' <summary>
    ''' Bubble sort of the rows by their StartTime column, parsed from text with DateTime.Parse,
    ''' earliest first. It sorts and returns the very array the caller passed, so the input is
    ''' reordered as well. Rows with equal times are never swapped and keep their order. Example:
    ''' 10:00, 09:00, 11:00 becomes 09:00, 10:00, 11:00 on the first pass, and later passes change
    ''' nothing. A value that does not parse throws FormatException.
    ''' </summary>
    Private Function sortByStartTime(ByVal inputDataRows() As DataRow) As DataRow()
        Dim dataRows() As DataRow = inputDataRows
        Dim j As Integer = dataRows.Length
        Dim i As Integer = 0
        ' Each pass moves the latest remaining time to position j - 1, then the range to check
        ' shrinks by one.
        While j >= 1
            Do While i < j - 1
                Dim startTime1 As DateTime = DateTime.Parse(Convert.ToString(dataRows(i).Item("StartTime")))
                Dim startTime2 As DateTime = DateTime.Parse(Convert.ToString(dataRows(i + 1).Item("StartTime")))
                If startTime1 > startTime2 Then
                    Dim tempRow As DataRow
                    tempRow = dataRows(i)
                    dataRows(i) = dataRows(i + 1)
                    dataRows(i + 1) = tempRow
                End If
                i += 1
            Loop
            i = 0
            j -= 1
        End While
        Return dataRows
    End Function

    ''' <summary>
    ''' The same bubble sort as sortByStartTime, ordered by the StopTime column instead.
    ''' </summary>
    Private Function sortByStopTime(ByVal inputDataRows() As DataRow) As DataRow()
        Dim dataRows() As DataRow = inputDataRows
        Dim j As Integer = dataRows.Length
        Dim i As Integer = 0
        While j >= 1
            Do While i < j - 1
                Dim stopTime1 As DateTime = DateTime.Parse(Convert.ToString(dataRows(i).Item("StopTime")))
                Dim stopTime2 As DateTime = DateTime.Parse(Convert.ToString(dataRows(i + 1).Item("StopTime")))
                If stopTime1 > stopTime2 Then
                    Dim tempRow As DataRow
                    tempRow = dataRows(i)
                    dataRows(i) = dataRows(i + 1)
                    dataRows(i + 1) = tempRow
                End If
                i += 1
            Loop
            i = 0
            j -= 1
        End While
        Return dataRows
    End Function

    ''' <summary>
    ''' The same hour, minute and second split as SetProgressLimitLabel, written to the elapsed
    ''' labels. For example, 59 shows as 00:00:59 and 61 as 00:01:01.
    ''' </summary>
    Private Sub UpdateRecordingProgress(ByVal seconds As Integer)
        Dim ss As Integer = seconds Mod 60
        Dim mm As Integer = ((seconds - ss) / 60) Mod 60
        Dim hh As Integer = ((((seconds - ss) / 60) - mm) / 60)

        UpdateComponentText(progressSecondLabel, ss.ToString.PadLeft(2, "0"c))
        UpdateComponentText(progressMinuteLabel, mm.ToString.PadLeft(2, "0"c))
        UpdateComponentText(progressHourLabel, hh.ToString.PadLeft(2, "0"c))
    End Sub

    ''' <summary>
    ''' Context-menu entry. It reuses the button's click path, including its disk-space check.
    ''' </summary>
    Private Sub addScheduleItem(ByVal sender As Object, ByVal e As EventArgs)
        newScheduleItemButton.PerformClick()
    End Sub

    ''' <summary>
    ''' Each tick adds one to the counter and shows it as seconds. Reaching elapsedTimeTarget stops
    ''' the recording with displayMsg False, so only the status line reports anything.
    ''' </summary>
    Private Sub manualRecordingTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles manualRecordingTimer.Tick
        elapsedTimeCounter += 1
        UpdateRecordingProgress(elapsedTimeCounter)
        If elapsedTimeCounter >= elapsedTimeTarget Then
            LnLog("=================================================")
            Log(String.Format("A manual recording reaches maximum duration {0} hours. Stop it...", New TimeSpan(0, 0, elapsedTimeTarget).TotalHours.ToString))
            StopManualCapture(False)
        End If
    End Sub

    ''' <summary>
    ''' Dispose(WaitHandle) returns whether this call disposed the timer. The event is never waited
    ''' on, so a callback that is already running may still finish after the field is cleared. Does
    ''' nothing when no timer exists.
    ''' </summary>
    Public Sub DisposeRecordingProgressUpdateTimer()
        Try
            If Not IsNothing(recordingProgressUpdateTimer) Then
                LnLog("Disposing recordingProgressUPdateTimer...")
                Dim mre As New System.Threading.ManualResetEvent(False)
                Dim success As Boolean = Me.recordingProgressUpdateTimer.Dispose(mre)
                Log("recordingProgressUpdateTimer disposed: " & success.ToString)
                recordingProgressUpdateTimer = Nothing
            End If
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback on a thread-pool thread, called once a second with the tuned Tuner as state.
    ''' It compares the time elapsed since the actual start with the scheduled length less one
    ''' second. Example: a 10:00:00 to 11:00:00 schedule gives 3599 s. At 3000 s the labels show
    ''' 00:50:00, and at 3596 s, with under five seconds left, the stop button is hidden.
    ''' </summary>
    Private Sub recordingProgressUpdateTimer_Elapsed(ByVal item As Object)
        Dim m_tuner As Tuner = CType(item, Tuner)
        Dim startTimeSpan As TimeSpan = Date.Now.Subtract(m_tuner.StartTimeActualValue())
        Dim scheduleTimeSpan As TimeSpan = m_tuner.StopTimeValue.Subtract(m_tuner.StartTimeValue.AddSeconds(1))
        If startTimeSpan.CompareTo(scheduleTimeSpan) <= 0 Then
            UpdateRecordingProgress(CInt(startTimeSpan.TotalSeconds))

            If New TimeSpan(m_tuner.StopTimeValue.Ticks - Now.Ticks).TotalSeconds < 5 Then
                SetScheduledRecordignBtnVisible(False)
            End If
        Else
            LnLog("schedule start: " & m_tuner.StartTime)
            Log("schedule stop: " & m_tuner.StopTime)

            Log("Expected record duration has elapsed. Recording should finish soon.")
            Log("Actual recording length: " & startTimeSpan.TotalSeconds & " sec, expect recording length:" & scheduleTimeSpan.TotalSeconds & " sec")
            ' Once past the schedule, up to ten extra seconds are only logged. Beyond that, the
            ' item is reported as failed, which resets the UI and disposes this timer.
            If startTimeSpan.Subtract(scheduleTimeSpan).TotalSeconds > 10 Then
                Log("More than 10 seconds has elapsed since schedule stop time. Set failure!")
                OnActionItemFailed(New TunerScheduleItem() With {.m_tuner = m_tuner, .tunerFriendlyID = TunerFriendlyID}, EventArgs.Empty)
            End If
        End If
    End Sub

    Private Sub previewPanel_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles previewPanel.Paint
        ' During a scan the panel shows progress text instead of the renderer; the progress reader
        ' invalidates it after each read.
        If scanningDigitalTv Then
            DrawDVBTTVChannelScanProgress(e.Graphics)
            Return
        End If
        RepaintPreviewWindow()
    End Sub

    ''' <summary>
    ''' With several rows selected, each row's Tuner is refreshed from the queue. Items already
    ''' recording are held back, and the rest are removed in one batch whose errors are ignored. If
    ''' more than one selected item is recording, only the last one found gets the confirmation
    ''' prompt.
    ''' </summary>
    Private Sub CheckAndRemoveMultipleScheduleItems()
        If scheduledItemListView.SelectedItems.Count = 0 Then Exit Sub
        If scheduledItemListView.SelectedItems.Count > 1 Then
            Dim itemsToRemove As New List(Of Tuner)
            Dim itemCurrentRecording As Tuner = Nothing
            For i As Integer = 0 To scheduledItemListView.SelectedItems.Count - 1
                Dim schedItem As TunerScheduleItem = CType(scheduledItemListView.SelectedItems(i).Tag, TunerScheduleItem)
                schedItem.m_tuner = ActionQueue.Instance(TunerFriendlyID).GetUpdatedTunerActionItem(schedItem.m_tuner)
                If schedItem.m_tuner.IsTunerScheduleCapturingStarted() Then
                    itemCurrentRecording = schedItem.m_tuner
                Else
                    itemsToRemove.Add(schedItem.m_tuner)
                End If
            Next
            Try
                removeScheduleItems(itemsToRemove)
            Catch
            End Try
            CheckAndRemoveScheduleItem(itemCurrentRecording)
        Else
            Dim schedItem As TunerScheduleItem = CType(scheduledItemListView.SelectedItems(0).Tag, TunerScheduleItem)
            schedItem.m_tuner = ActionQueue.Instance(TunerFriendlyID).GetUpdatedTunerActionItem(schedItem.m_tuner)
            CheckAndRemoveScheduleItem(schedItem.m_tuner)
        End If
    End Sub

    ''' <summary>
    ''' An item that has started recording is not removed here. After the user confirms, the stop
    ''' button's handler stops the current scheduled recording. Any other item is removed from the
    ''' queue, and a Nothing argument does nothing.
    ''' </summary>
    Private Sub CheckAndRemoveScheduleItem(ByVal scheduleItem As Tuner)
        If IsNothing(scheduleItem) Then Exit Sub
        If scheduleItem.IsTunerScheduleCapturingStarted Then
            Dim userChoice As MsgBoxResult = _
                MsgBox("The ElvaRia Digital Video Recorder detected that the selected schedule item has started recording." & _
                       vbNewLine & vbNewLine & _
                       "The schedule item will be stopped if you continue to delete the selected scheduled item." & _
                       vbNewLine & vbNewLine & _
                       "Do you want to continue the deletion?", _
                       MsgBoxStyle.YesNo Or MsgBoxStyle.Question, _
                       "Digital Video Recorder")
            If userChoice = MsgBoxResult.Yes Then
                stopScheduledRecordingButton.PerformClick()
            End If
        Else
            removeScheduleItem(scheduleItem)
        End If
    End Sub

    ''' <summary>
    ''' Synchronized on this instance, so removals from the keyboard and from the menu do not
    ''' interleave. The list is rebuilt from the queue afterwards.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Sub removeScheduleItem(ByVal scheduleItem As Tuner)
        ActionQueue.Instance(TunerFriendlyID).RemoveActionItem(scheduleItem)
        populateScheduleListView()
    End Sub

    ''' <summary>
    ''' Batch form of removeScheduleItem, under the same instance lock.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Sub removeScheduleItems(ByVal scheduleItems As List(Of Tuner))
        ActionQueue.Instance(TunerFriendlyID).RemoveActionItems(scheduleItems)
        populateScheduleListView()
    End Sub

    ''' <summary>
    ''' Stops the scheduled recording that is currently capturing, if its item allows it; the
    ''' 5-second figure is used only in the message. The progress timer is disposed before the stop
    ''' is signalled, so no further progress or overrun checks run for this item.
    ''' </summary>
    Private Sub stopScheduledRecordingButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles stopScheduledRecordingButton.Click
        LnLog("=================================================")
        Dim tunerDVRAction As Tuner = ActionQueue.Instance(TunerFriendlyID).GetScheduleCapturingItem()
        If IsNothing(tunerDVRAction) Then
            MsgBox("The ElvaRia Digital Video Recorder cannot find any started scheduled recordings.", _
                   MsgBoxStyle.Exclamation, _
                   "ElvaRia Digital Video Recorder")
            Exit Sub
        End If
        If Not tunerDVRAction.CanScheduledCapturingBeStopped() Then
            Dim minScheduleSeconds As Integer = 5
            MsgBox("The ElvaRia Digital Video Recorder cannot stop recording." & vbNewLine & vbNewLine & _
                   String.Format("The minimum recording length is {0} seconds.", minScheduleSeconds.ToString), _
                   MsgBoxStyle.Exclamation, _
                   "ElvaRia Digital Video Recorder")
            Exit Sub
        End If
        DisposeRecordingProgressUpdateTimer()
        elapsedTimeCounter = 0
        SetScheduledRecordignBtnVisible(False)
        SetTunerAction(TunerActions.TunerWork_CaptureStopRequested)     'stops capturing and go to preview.
        Application.DoEvents() 'updates label on PreviewHost in UI thread
        UpdateComponentEnabled(startManualRecordButton, True)

        RaiseEvent EventUpdateLocalSpace(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Delete removes the selected rows and is marked handled, so the list view does not process
    ''' the key further. The key is ignored while the control is disabled.
    ''' </summary>
    Private Sub scheduledItemListView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles scheduledItemListView.KeyDown
        If Not Me.Enabled Then Exit Sub
        If e.KeyCode = Keys.Delete Then
            e.Handled = True
            CheckAndRemoveMultipleScheduleItems()
        End If
    End Sub

    ''' <summary>
    ''' Context-menu remove entry. Exceptions are logged instead of reaching the menu.
    ''' </summary>
    Private Sub removeScheduleItem(ByVal sender As Object, ByVal e As EventArgs)
        Try
            CheckAndRemoveMultipleScheduleItems()
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the disk-space check applies to adding a schedule. The per-tuner form is given this
    ''' control, the composite or DVB-T mode from the current input and the current preview channel.
    ''' It is then shown modally and disposed after it closes.
    ''' </summary>
    Private Sub newScheduleItemButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles newScheduleItemButton.Click
        Dim tune1 As String = String.Empty
        Dim tune2 As String = String.Empty
        If Not ContinueToTune(False, False, True, tune1, tune2) Then
            Log(tune1)
            MsgBox(tune2 + vbNewLine + vbNewLine + "Please free up more space to add new shedule items.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Exit Sub
        End If

        Try
            System.Net.Dns.GetHostName()
        Catch
        End Try

        Try
            Dim scheduleItemForm As addScheduleItemForManagedCPP = addScheduleItemForManagedCPP.Instance(TunerFriendlyID)
            scheduleItemForm.base = Me
            scheduleItemForm.previewPanelMode = If(IsExternalInput(), TunerInput.VideoInputComposite, TunerInput.VideoInputDVBT)
            scheduleItemForm.channelName = previewChannel
            scheduleItemForm.ShowDialog(Me)
            scheduleItemForm.Dispose()
        Catch ex As Exception
            MsgBox("Could not add schedule item to the ElvaRia Digital Video Recorder schedule." & vbNewLine & vbNewLine & ex.Message, _
                   MsgBoxStyle.Exclamation, _
                   "ElvaRia Digital Video Recorder")
        End Try
    End Sub

    ''' <summary>
    ''' The sender is the TunerScheduleItem built by the schedule form. The row is added without
    ''' rebuilding the whole list.
    ''' </summary>
    Private Sub OnAddScheduleItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim scheduleItem As TunerScheduleItem = CType(sender, TunerScheduleItem)
        AddScheduleItemToListView(scheduledItemListView, scheduleItem)
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread with a blocking Invoke, then adds one row. The icon comes from the
    ''' combo-box entry that matches the tuning values and is stored under its resource key in the
    ''' list's image list; -1 means no icon. The row text shows start and stop on a 12-hour clock
    ''' with AM/PM, followed by the start date as day/month/year. The tooltip adds the sub-channel.
    ''' </summary>
    Private Sub AddScheduleItemToListView(ByVal guiComponent As System.Windows.Forms.ListView, ByVal scheduleItem As TunerScheduleItem)
        If guiComponent.InvokeRequired Then
            guiComponent.Invoke(New Action(Of ListView, TunerScheduleItem)(AddressOf AddScheduleItemToListView), New Object() {guiComponent, scheduleItem})
            Exit Sub
        End If

        Dim subChannel As String = String.Empty

        ' Composite recordings show a fixed label and DVB-T ones their sub-channel; any other
        ' source leaves the tooltip suffix empty.
        Select Case scheduleItem.m_tuner.VideoSource
            Case TunerInput.VideoInputComposite
                subChannel = "Composite"
            Case TunerInput.VideoInputDVBT
                subChannel = scheduleItem.m_tuner.SubChannel
        End Select
        ' All-zero tuning values (composite) match the composite entry; otherwise the service is
        ' looked up by frequency and IDs.
        Dim schedTunerItem As TunerComboBoxItem = GetDVBChannel(0, scheduleItem.m_tuner.Frequency, scheduleItem.m_tuner.ONID, scheduleItem.m_tuner.TSID, scheduleItem.m_tuner.SID)

        ' The image list is created once and reused for all rows, sized 30 or 36 pixels square
        ' depending on the screen layout.
        Dim schedImgList As ImageList = guiComponent.LargeImageList
        If IsNothing(schedImgList) Then
            schedImgList = New ImageList
            schedImgList.ColorDepth = ColorDepth.Depth32Bit
            If CV247Utility.Instance().IsSmallScreenDVR() Then
                schedImgList.ImageSize = New Size(30, 30)
            Else
                schedImgList.ImageSize = New Size(36, 36)
            End If
        End If

        Dim iconIndex As Integer = -1
        If Not IsNothing(schedTunerItem) Then
            Dim chImage As Image = schedTunerItem.GetIcon_ListView()

            schedImgList.Images.Add(schedTunerItem.ChannelIconResource, chImage)
            iconIndex = schedImgList.Images.IndexOfKey(schedTunerItem.ChannelIconResource)
        End If
        Log("iconIndex: " & iconIndex.ToString)
        guiComponent.LargeImageList = schedImgList
        guiComponent.SmallImageList = schedImgList

        ' showing start and stop in front row of listview
        Dim newItem As New ListViewItem(scheduleItem.m_tuner.StartTimeValue.ToString("hh:mm:ss tt") & " to " & _
                                        scheduleItem.m_tuner.StopTimeValue.ToString("hh:mm:ss tt") & _
                                        " - " & scheduleItem.m_tuner.StartTimeValue.ToString("dd/MM/yyyy"), _
                                        iconIndex)
        newItem.Tag = scheduleItem
        newItem.ToolTipText = newItem.Text & ", " & subChannel
        guiComponent.Items.Add(newItem)
        guiComponent.ShowItemToolTips = True

        'set scheduleItem sorter mechanism
        guiComponent.ListViewItemSorter = New DVRTunerScheduleStartTimeComparer

        'Enabled alternate-row highlighted.
        Dim index As Integer = guiComponent.Items.IndexOf(newItem)
        ' Assigning ListViewItemSorter sorts the ListView at once, so the new row may land in the
        ' middle of the list. Every row from that point to the end has shifted, so each is
        ' recoloured. Example: a new row at index 2 of 5 gives rows 2 and 4 the alternate colour
        ' and row 3 the window colour.
        For i As Integer = index To guiComponent.Items.Count - 1
            Dim rowBkColor As Color = SystemColors.Window
            If i Mod 2 = 0 Then
                rowBkColor = CV247Utility.Instance().GetDVRBackColorListViewAlter()
            End If
            guiComponent.Items(i).BackColor = rowBkColor
        Next

        guiComponent.Refresh()

        ' Any row present means removal is possible, so the full menu replaces the add-only one.
        guiComponent.ContextMenu = Me.scheduleContextMenu

    End Sub

    ''' <summary>
    ''' Rebuilds the list from the queue on the UI thread. With no items, the status returns to
    ''' Ready unless it still ends in Initialising, the add-only menu is set and manual recording is
    ''' enabled. Otherwise each item goes through AddScheduleItemToListView, which sets the full
    ''' menu.
    ''' </summary>
    Private Sub populateScheduleListView()
        If scheduledItemListView.InvokeRequired Then
            scheduledItemListView.Invoke(New Action(AddressOf populateScheduleListView), New Object(-1) {})
            Exit Sub
        End If
        Me.scheduledItemListView.SuspendLayout()

        Me.scheduledItemListView.Items.Clear()

        Dim dvrscheduleItems As IList(Of Tuner) = ActionQueue.Instance(TunerFriendlyID).GetScheduledItems()
        Dim enumerator As IEnumerator(Of Tuner) = Nothing

        If dvrscheduleItems.Count = 0 Then
            If Not Me.statusLabel.Text.EndsWith("Initialising") Then
                UpdateTunerStatusMsg("Ready ...")
            End If
            Me.scheduledItemListView.ContextMenu = Me.emptyScheduleContextMenu
            UpdateComponentEnabled(manualRecordingGroupBox, True)
        Else
            Try
                enumerator = dvrscheduleItems.GetEnumerator
                While enumerator.MoveNext
                    Dim schedItem As Tuner = enumerator.Current

                    AddScheduleItemToListView(scheduledItemListView, New TunerScheduleItem() With {.m_tuner = schedItem, .tunerFriendlyID = TunerFriendlyID})
                End While

            Finally
                If enumerator IsNot Nothing Then
                    enumerator.Dispose()
                End If
            End Try
        End If
        Me.scheduledItemListView.ResumeLayout()
    End Sub

    ''' <summary>
    ''' When the box is checked and muting is not yet the default, the user is offered the default,
    ''' stored as "1" in DVRMuteSound; unmuting leaves that value alone. The box state is then
    ''' applied to the preview graph if one exists. Registry errors are ignored.
    ''' </summary>
    Private Sub muteSoundCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles muteSoundCheckBox.CheckedChanged
        If IsTunerMute() Then
            Try
                If Not IsDVRSoundMuteByDefault() AndAlso MsgBox("Would you like the preview sound to be automatically muted each time the ElvaRia Digital Video Recorder is opened?", _
                                                                MsgBoxStyle.YesNo Or MsgBoxStyle.Question, _
                                                                "ElvaRia Digital Video Recorder") = MsgBoxResult.Yes Then
                    RegistryEditor.Instance().WriteCVLibraryRegistryValue("DVRMuteSound", "1")

                End If
            Catch
            End Try
        End If
        Try
            If Not IsNothing(Me.timeShiftSourceGraph) Then
                Me.timeShiftSourceGraph.SetPreviewMute(IsTunerMute())
            End If
        Catch ex As Exception
            LogException(ex)
        End Try
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Clicking the label toggles the box, which runs the CheckedChanged handler above.
    ''' </summary>
    Private Sub muteLabel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles muteLabel.Click
        Me.muteSoundCheckBox.Checked = Not Me.muteSoundCheckBox.Checked
    End Sub

#End Region '"CDVRRecordControl properties"

#Region "recording section, what to record"
#End Region 'recording section, what to record

#Region "Tuner Tasks, when to start"
    ''' <summary>
    ''' Tuner is not working, it is ready to work on selecting tuner input, starting preview/record from a tuner.
    ''' </summary>
    Public Function IsTunerIdle() As Boolean
        ' Any action other than TunerWork_Unknown, including DVRService_Stop, counts as busy.
        Return (GetTunerAction() = TunerActions.TunerWork_Unknown)
    End Function

    ''' <summary>
    ''' Runs up to three checks in order: busy, a schedule due soon (the message says 30 seconds),
    ''' then low disk space. The first failing check sets shortMsg and the later ones are skipped.
    ''' On failure, longMsg becomes the full sentence with a "detected that" prefix and shortMsg
    ''' gets a capital first letter; on success both stay empty. Example: if only the disk check
    ''' fails, shortMsg reads "Hard drive space is less than" followed by the last reported free
    ''' space.
    ''' </summary>
    Public Function ContinueToTune(ByVal checkTunerIdle As Boolean, ByVal checkScheduleItems As Boolean, ByVal checkHDSpace As Boolean _
                                   , ByRef shortMsg As String, ByRef longMsg As String) As Boolean
        Dim toContinue As Boolean = True
        shortMsg = String.Empty
        longMsg = String.Empty
        If (checkTunerIdle AndAlso (Not IsTunerIdle())) Then
            shortMsg = "the tuner is busy at work. Please wait..."
            ' A stopped service is reported differently from an ordinary busy tuner.
            If GetTunerAction() = TunerActions.DVRService_Stop Then
                shortMsg = String.Format("the {0} is stopped.", "ElvaRia DVR Recording Service")
            End If
            toContinue = False
        End If
        If (checkScheduleItems) Then
            If (toContinue) AndAlso Not IsNothing(ActionQueue.Instance(TunerFriendlyID).GetScheduleItemsAlpha()) Then
                shortMsg = String.Format("a schedule recording will start in less than {0} seconds.", 30)
                toContinue = False
            End If
        End If
        If (checkHDSpace AndAlso toContinue AndAlso Not EnoughHDSpace()) Then
            shortMsg = String.Format("hard drive space is less than {0}.", CV247Utility.Instance().GetFormattedHDSpace(HDSpace))
            toContinue = False
        End If
        If Not toContinue AndAlso Not shortMsg.Equals(String.Empty) Then
            longMsg = "The ElvaRia Digital Video Recorder detected that " & shortMsg
            shortMsg = CV247Utility.Instance().UppercaseFirstLetter(shortMsg)
        End If
        Return toContinue
    End Function

    ''' <summary>
    ''' Unlike ContinueToTune, both conditions are collected. A busy tuner and any pending schedule
    ''' item each append one instruction line to warningMsg. Returns True with an empty message when
    ''' neither applies.
    ''' </summary>
    Public Function ContinueToScanChannel(ByRef warningMsg As String) As Boolean
        Dim toContinue As Boolean = True
        warningMsg = String.Empty
        If Not IsTunerIdle() Then
            If (IsTunerManualCapturing() OrElse IsTunerScheduleCapturing()) Then
                warningMsg = String.Format("- Stop recording on {0} (tuner {1}).", _
                                           ActionQueue.Instance(TunerFriendlyID).GetTunerDisplayName(), _
                                           TunerFriendlyID.ToString) & vbNewLine & vbNewLine
            Else
                warningMsg = String.Format("- Wait for the tuner {0} (tuner {1}) to complete the task.", _
                                           ActionQueue.Instance(TunerFriendlyID).GetTunerDisplayName(), _
                                           TunerFriendlyID.ToString)
            End If
            toContinue = False
        End If

        If Not IsNothing(ActionQueue.Instance(TunerFriendlyID).GetNextScheduleItem()) Then
            warningMsg += String.Format("- Remove all scheduled items on tuner {0} (tuner {1}).", _
                                        ActionQueue.Instance(TunerFriendlyID).GetTunerDisplayName(), _
                                        TunerFriendlyID.ToString) & vbNewLine & vbNewLine
            toContinue = False
        End If
        Return toContinue
    End Function

    ''' <summary>
    ''' Switches the preview to another input. After the busy, schedule and disk checks pass,
    ''' DVBParam is set to the service. Any input whose runtime type is not exactly DvbService sets
    ''' it to Nothing, which marks the composite input. The control thread is then signalled to
    ''' submit a preview-start request.
    ''' </summary>
    Public Sub SwitchTo(ByVal isUserAction As Boolean, ByVal m_tunerInput As ICVTunerInput)
        Try
            LnLog("SwitchTo...")
            previewPanel.Invalidate()
            Dim tune1 As String = String.Empty
            Dim tune2 As String = String.Empty
            If Not ContinueToTune(True, True, True, tune1, tune2) Then
                If isUserAction Then
                    MsgBox(tune2, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Else
                    UpdateTunerStatusMsg(tune1)
                End If
                Log(tune1)
                Exit Sub
            End If

            UpdateComponentEnabled(startManualRecordButton, False)
            UpdateComponentEnabled(dvbtChannelScanButton, False)

            Dim m_dvbService As DvbService = Nothing
            If m_tunerInput.GetType() Is GetType(DvbService) Then
                m_dvbService = CType(m_tunerInput, DvbService)
            End If
            Me.DVBParam = m_dvbService
            SetTunerAction(TunerActions.TunerWork_PreviewStartRequested)
            UpdateTunerStatusMsg(String.Format("Switching to {0} ...", Me.GetTunerInutDisplay))
        Catch ex As Exception
            LogException(ex)
        Finally
            ' If the preview request was not made because a check failed or an exception occurred,
            ' the combo box is set back to the previewing state.
            If Not Me.TunerAction = TunerActions.TunerWork_PreviewStartRequested Then
                Me.tunerInputComboBoxUC.SetTunerActionDone(TunerInputStates.Previewing)
            End If
        End Try
    End Sub

#End Region 'Tuner Tasks, when to start

#Region "Tuner info: relative to tuner configuration"

    ''' <summary>
    ''' Builds the combo-box entries. The composite input comes first, at icon index 0, when the
    ''' tuner supports it; then one entry follows per loaded DVB service, with icon index equal to
    ''' its list position plus that offset. Example: composite supported and three services give
    ''' icon indexes 0, 1, 2 and 3. The list is added to the combo box with the two property names
    ''' as display and value members, and it is returned for DVBChannelList.
    ''' </summary>
    Protected Overridable Function GetCaptureInputItemList() As List(Of ChannelToVideoInputMap)
        LnLog("GetCaptureInputItemList...")
        Dim m_vitmList As New List(Of ChannelToVideoInputMap)
        Dim nameDisplay As String
        Dim itemIndex As Integer = 0
        If IsTunerSupportExternalInput() Then
            Dim m_tunerComboBoxItem As New TunerComboBoxItem(Me.TunerFriendlyID, New CVVideoInputComposite)
            m_tunerComboBoxItem.LoadChannelIcon(0, Me)
            m_vitmList.Insert(0, New ChannelToVideoInputMap() With {.VideoInputNameDisplay = DirectShowUtils.Instance().GetTunerInputNameComposite(), .VideoInputObj = m_tunerComboBoxItem})
            itemIndex = 1
        End If

        Dim m_tunerComboBoxItem1 As TunerComboBoxItem
        If Not IsNothing(Me._dvbServiceList) AndAlso _dvbServiceList.Count > 0 Then
            For Each serviceInfo As DvbService In _dvbServiceList
                ' The display name combines the service name with the frequency of the network
                ' that GetDigitalTvChannelInfoList attached to it.
                nameDisplay = CV247Utility.Instance().GetDVBServiceNameDisplay(serviceInfo.ServiceName, serviceInfo.DVBNetwork.Frequency)
                m_tunerComboBoxItem1 = New TunerComboBoxItem(Me.TunerFriendlyID, serviceInfo)
                itemIndex = If(IsTunerSupportExternalInput(), 1, 0) + _dvbServiceList.IndexOf(serviceInfo)
                m_tunerComboBoxItem1.LoadChannelIcon(itemIndex, Me)
                m_vitmList.Add(New ChannelToVideoInputMap() With {.VideoInputNameDisplay = nameDisplay, .VideoInputObj = m_tunerComboBoxItem1})
            Next
            itemIndex += 1
        End If

        Dim dataTextFieldValue As String = "VideoInputNameDisplay"
        Dim dataValueFieldValue As String = "VideoInputObj"
        tunerInputComboBoxUC.AddRange(m_vitmList, dataTextFieldValue, dataValueFieldValue)
        LogLn("GetCaptureInputItemList done.")
        Return m_vitmList
    End Function

    ''' <summary>
    ''' Clears both the combo box and DVBChannelList so a rescan can reload them. Does nothing when
    ''' the list is empty or not yet built.
    ''' </summary>
    Protected Sub RemoveCaptureInputItemList()
        If IsNothing(Me.DVBChannelList) OrElse Me.DVBChannelList.Count = 0 Then Return
        tunerInputComboBoxUC.RemoveRange()
        DVBChannelList.Clear()
    End Sub

    ''' <summary>
    ''' Reloads _dvbServiceList from the tuning XML file. Returns False when DVB-T is unsupported,
    ''' when the file is missing or when no service survives filtering. Returns True, leaving the
    ''' list untouched, when no scan is recorded. HD services are dropped unless the DVR EnableHD
    ''' setting is on, and services that are not visible are skipped.
    ''' </summary>
    Public Function GetDigitalTvChannelInfoList() As Boolean
        LnLog("GetDigitalTvChannelInfoList...")
        If Not IsTunerSupportDVBTTV() Then
            Log("Tuner doesn't support DVB-T. Return")
            Return False
        End If

        If Not IsDTTChannleScanned(TunerFriendlyID) Then
            Log("DTTScanned registry value is 0 Return.")
            Return True
        End If

        ' The list is emptied before the file check, so a missing file leaves no old services
        ' behind.
        If Not IsNothing(_dvbServiceList) Then
            _dvbServiceList.Clear()
        Else
            _dvbServiceList = New List(Of DvbService)
        End If
        Dim xmlFile As IO.FileInfo = DirectShowUtils.Instance().GetFreeViewXMLFileInfo(CaptureAndConvert.ApplicationSource.DVR, TunerFriendlyID)
        If Not xmlFile.Exists Then
            Log("Could not find valid tuning XML file!")
            Return False
        End If

        Dim networkList As List(Of DvbNetwork) = CaptureAndConvert.Utilities.DirectShowUtils.Instance().GetDVBNetworkList(xmlFile.FullName, False)
        If Not IsNothing(networkList) Then
            Log("EnabledHD reg value:" & ElvaRia.Components.Configuration.CConfig.DVR.EnableHD.ToString)
            For Each network As DvbNetwork In networkList
                For Each service As DvbService In network.DvbServices
                    ' Each service keeps a reference to its network. The Get...Id functions and
                    ' the display name read network values through it.
                    service.DVBNetwork = network
                    If Not ElvaRia.Components.Configuration.CConfig.DVR.EnableHD And service.Video.IsHighDefVideo Then Continue For
                    If service.IsVisible Then _dvbServiceList.Add(service)  '_dvbServiceList can be emty if DVR.EnableHD is false.
                Next
            Next
        End If

        If IsNothing(_dvbServiceList) OrElse _dvbServiceList.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Maps a queued item's tuning values back to a service object, using both the tuning XML file
    ''' and the loaded service list.
    ''' </summary>
    Private Function GetDVBService(ByVal tunerItem As TunerScheduleItem) As ICVTunerInput
        Dim xmlFile As IO.FileInfo = DirectShowUtils.Instance().GetFreeViewXMLFileInfo(CaptureAndConvert.ApplicationSource.DVR, tunerItem.tunerFriendlyID)
        Return CV247Utility.Instance().GetDVBServiceByTuningParam(CaptureAndConvert.ApplicationSource.DVR, tunerItem.m_tuner.VideoSource _
                                          , tunerItem.m_tuner.Frequency, tunerItem.m_tuner.ONID, tunerItem.m_tuner.TSID, tunerItem.m_tuner.SID _
                                          , TunerFriendlyID, tunerItem.m_tuner.SubChannel, xmlFile.FullName, _dvbServiceList)
    End Function

#End Region

#Region "Event handlers from CaptureGraph object for hadling the events raised by the encoding device(s)"
    'Delegate for handling dShowEvent
    Public Sub OnDShowFatalError(ByVal ex As Exception)
        ' Failure callback of the preview graph. It shows the error text and only logs if the
        ' message box itself fails.
        Try
            MsgBox("The ElvaRia Digital Video Recorder encountered a fatal error! Please restart the ElvaRia Digital Video Recorder and try again" & vbNewLine & vbNewLine & ex.ToString)
        Catch ex1 As Exception
            LogException(ex1)
        End Try
    End Sub

    ''' <summary>
    ''' Event callback of the preview graph. On Complete, the graph is disposed on a worker thread
    ''' rather than inside the callback; a time-hole event is only logged.
    ''' </summary>
    Public Sub OnDShowEvent(ByVal evCode As Integer, ByVal param1 As Integer, ByVal param2 As Integer)
        Try
            Select Case evCode
                Case DirectShowLib.EventCode.Complete
                    Utilities.ThreadFactory.QueueUserWorkItem(AddressOf DisposeSBERenderGraph)
                Case DirectShowLib.EventCode.StreamBufferTimeHole
                    Log("SBE timehole event!")
            End Select
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

#End Region 'Delegate of event handlers for managing the UI state when events are raised by CaptureGraph

#Region "UI properties relative to tuner object"

    ''' <summary>
    ''' Asks the current preview graph, if any, to repaint its video.
    ''' </summary>
    Public Sub RepaintPreviewWindow()
        If Not IsNothing(Me.timeShiftSourceGraph) Then
            Me.timeShiftSourceGraph.RepaintRenderer()
        End If
    End Sub

    Private Sub DrawDVBTTVChannelScanProgress(ByVal g As Graphics)
        ' The progress text sits at (11, 10) in a 400 x 80 box and carries the percentage and
        ' channel count from the last progress read.
        Dim recF As New RectangleF(New PointF(11, 10), New SizeF(400, 80))
        DrawText(g, "Scanning Freeview (DVBT) ... " & scanDonePercentage & " %  (" & numScanedChannels & " channels found)", recF)
    End Sub

    ''' <summary>
    ''' Draws white text into the given box with a 9.75-point font. The measured size is not used
    ''' for layout.
    ''' </summary>
    Private Sub DrawText(ByVal g As Graphics, ByVal msg As String, ByVal recF As RectangleF)
        Dim sbText As New SolidBrush(Color.FromArgb(255, 255, 255, 255))
        Dim f As New Font("Segoe UI", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        Dim sz As New SizeF(previewPanel.Width, 5000)
        g.MeasureString(msg, f, sz)
        g.DrawString(msg, f, sbText, recF)
        ' Disposes its own brush and font. The Graphics it was given stays with the caller.
        sbText.Dispose()
        f.Dispose()
    End Sub

    Private Sub previewPanel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles previewPanel.MouseEnter
        SetTooltip(previewPanel, ToolTipHelper.GetToolTipText(previewPanel))
    End Sub

    Private Sub previewPanel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles previewPanel.MouseLeave
        ToolTipHelper.HideToolTip(previewPanel)
    End Sub

#End Region 'UI properties relative to tuner object

#Region "Tuner methods"

#Region "Logging"

    ''' <summary>
    ''' All four logging helpers prefix the tuner number, as "[T1] " for tuner 1, and ignore
    ''' Nothing.
    ''' </summary>
    Private Sub LogException(ByVal ex As Exception)
        If IsNothing(ex) Then Exit Sub
        Utilities.Logger.LnLog("[T" & Me.TunerFriendlyID.ToString & "] " & ex.ToString)
    End Sub

    Public Sub LnLog(ByVal msg As String)
        If IsNothing(msg) Then Exit Sub
        Utilities.Logger.LnLog("[T" & Me.TunerFriendlyID.ToString & "] " & msg)
    End Sub

    Public Sub Log(ByVal msg As String)
        If IsNothing(msg) Then Exit Sub
        Utilities.Logger.Log("[T" & Me.TunerFriendlyID.ToString & "] " & msg)
    End Sub

    Public Sub LogLn(ByVal msg As String)
        If IsNothing(msg) Then Exit Sub
        Utilities.Logger.LogLn("[T" & Me.TunerFriendlyID.ToString & "] " & msg)
    End Sub

    ''' <summary>
    ''' Formats the current time and date as "[long time, short date] " in the thread's culture.
    ''' </summary>
    Private Function NowTime() As String
        Return "[" & Now.ToLongTimeString & ", " & Now.ToShortDateString & "] "
    End Function

    ''' <summary>
    ''' Writes the recording-mode value into the tuner's registry key. A Nothing value throws before
    ''' the registry is touched. The key opened last is closed in the Finally whether or not the
    ''' write succeeded, and any exception is passed on to the caller.
    ''' </summary>
    Private Sub WriteDVRRecordingModeRegistryValue(ByVal value As String)
        If IsNothing(value) Then
            Throw New ApplicationException("Invalid key-value pair is detected when writing a value into ElvaRia DVR registry.")
        End If

        Dim dvrsource As RegistryKey = Nothing
        Try
            ' If the per-tuner key is missing, the parent keys are created and the value is
            ' written on the "ElvaRia DVR" key instead, not on a per-tuner key. Writing needs
            ' write access to HKEY_LOCAL_MACHINE, otherwise this throws.
            dvrsource = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia DVR\Source" & TunerFriendlyID, True)
            If IsNothing(dvrsource) Then
                dvrsource = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia", True)
                If IsNothing(dvrsource) Then
                    dvrsource = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
                    If IsNothing(dvrsource) Then
                        Throw New ApplicationException("Could not open HKEY_LOCAL_MACHINE\SOFTWARE sub key.")
                    Else
                        dvrsource = dvrsource.CreateSubKey("ElvaRia")
                    End If
                End If
                dvrsource = dvrsource.CreateSubKey("ElvaRia DVR")
            End If
            dvrsource.SetValue(CaptureAndConvert.Constants.REG_RECORDINGMODE, value)
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(dvrsource) Then dvrsource.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Only the exact string "1" counts as scanned; a missing value or any other text gives False.
    ''' </summary>
    Public Function IsDTTChannleScanned(ByVal tunerFriendlyID As Byte) As Boolean
        Dim isScanned As String = Utilities.RegistryEditor.Instance().Read(tunerFriendlyID, "DTTScanned")
        If Not IsNothing(isScanned) AndAlso isScanned.Equals("1") Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region '"Logging"

#Region "Tuner main thread and its major tasks."

    ''' <summary>
    ''' Control-thread loop: it handles the current TunerAction, then waits for the next signal. The
    ''' first pass therefore runs before any request and logs TunerWork_Unknown as an invalid
    ''' command. Actions with no case here, such as a schedule capture or a service stop, are only
    ''' logged. SetTunerAction with toSet False records an action without waking this loop. The loop
    ''' ends only on an exception.
    ''' </summary>
    Protected Overridable Sub ControlThreadStart()
        ' The culture is set so that dates formatted on this thread follow the application's
        ' culture.
        Threading.Thread.CurrentThread.CurrentCulture = CV247Utility.Instance().CVCultureInfo.DotNetCultureInfo

        LnLog("ControlThreadStart...")
        Try
            While (True)
                Select Case (TunerAction)
                    Case TunerActions.TunerWork_ScanDVBTDeviceRequested
                        OnSubmitDVBScanRequest()
                    Case TunerActions.TunerWork_PreviewStartRequested
                        OnSubmitPreviewStartRequest()
                    Case TunerActions.TunerWork_PreviewStopRequested
                        OnSubmitPreviewStopRequest()
                    Case TunerActions.TunerWork_RenderSBESource
                        ' Rendering needs the UI thread. OnRenderSBESource marshals there with
                        ' Invoke, and this thread waits until it finishes.
                        OnRenderSBESource(Me.previewPanel)
                    Case TunerActions.TunerWork_CaptureStartRequested
                        OnSubmitCaptureStartRequest()
                    Case TunerActions.TunerWork_CaptureStopRequested
                        OnSubmitCaptureStopRequest()
                    Case Else
                        Log("Invalid command: " & TunerAction.ToString)
                End Select
                _queueEvent.WaitOne()
            End While
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    Public Function IsTunerManualCapturing() As Boolean
        Return (Not IsNothing(ActionQueue.Instance(TunerFriendlyID).GetManualCapturingItem()))
    End Function
    Public Function IsTunerScheduleCapturing() As Boolean
        Return (Not IsNothing(ActionQueue.Instance(TunerFriendlyID).GetScheduleCapturingItem()))
    End Function
    ''' <summary>
    ''' True only when the queue holds a scan item and a progress file can be read. OnFormLoad uses
    ''' this to pick up a scan that is still pending.
    ''' </summary>
    Public Function IsTunerScanningDVBTChannel() As Boolean
        Dim tunerScheduleItem As Tuner = ActionQueue.Instance(TunerFriendlyID).GetDVBTScanItem()
        Dim progress As XmlDVRScanDVBTProgress = CV247Utility.Instance().ReadXmlDVRScanDVBTProgress(TunerFriendlyID)
        Return Not IsNothing(tunerScheduleItem) AndAlso Not IsNothing(progress)
    End Function
    ''' <summary>
    ''' Reads TunerAction through the reader lock; the two log lines record each query.
    ''' </summary>
    Public Function IsTunerRenderingSBEGraph() As Boolean
        LnLog("IsTunerRenderingSBEGraph...")
        Log(GetTunerAction.ToString)
        Return (GetTunerAction() = TunerActions.TunerWork_RenderSBESource)
    End Function

    ''' <summary>
    ''' Handles AddedCaptureItem after a manual (CaptureStartRequested) or scheduled
    ''' (ScheduleCaptureStartRequested) recording has stopped, resetting buttons and progress. The
    ''' preview is then rebuilt without dialogs, except after a manual stop when a schedule is due
    ''' or disk space is low; then the tuner is only marked idle without waking the control thread.
    ''' Other actions just re-enable the scan button and mark the tuner idle.
    ''' </summary>
    Private Sub OnAddStep2Item(ByVal sender As Object, ByVal e As EventArgs)
        LnLog("CDVRRecordControl.OnAddStep2Item...")
        Dim tunerScheduleItem As TunerScheduleItem = CType(sender, TunerScheduleItem)
        Dim toTuneInput As Boolean = False
        Select Case tunerScheduleItem.m_tuner.Action
            Case TunerActions.TunerWork_CaptureStartRequested
                Log("Stopped a manual recording.")
                UpdateComponentEnabled(stopManualRecordButton, False)
                manualRecordingTimer.Enabled = False
                UpdateTunerStatusMsg("Stopped")
                Dim tune1 As String = String.Empty
                Dim tune2 As String = String.Empty
                If Not ContinueToTune(False, True, True, tune1, tune2) Then
                    Log(tune1 & " Don't rebuilt SBE render graph!")
                Else
                    toTuneInput = True
                End If
            Case TunerActions.TunerWork_ScheduleCaptureStartRequested
                Log("Stopped a schedule recording.")
                SetScheduledRecordignBtnVisible(False)
                DisposeRecordingProgressUpdateTimer()
                elapsedTimeCounter = 0
                ' Shows the planned stop time minus the actual start. Example: an actual start of
                ' 20:00:03 and a planned stop of 21:00:00 show 00:59:57.
                Dim tspanUpdate As TimeSpan = tunerScheduleItem.m_tuner.StopTimeValue.Subtract(tunerScheduleItem.m_tuner.StartTimeActualValue)
                UpdateRecordingProgress(CInt(tspanUpdate.TotalSeconds))

                UpdateComponentEnabled(manualRecordingGroupBox, True)
                UpdateComponentEnabled(startManualRecordButton, True)
                UpdateComponentEnabled(scheduledRecordingGroupBox, True)
                UpdateComponentEnabled(dvbtChannelScanButton, True)

                populateScheduleListView()
                If scheduledItemListView.Items.Count = 0 Then
                    UpdateTunerStatusMsg("A schedule recording is complete.")
                End If
                toTuneInput = True
        End Select

        UpdateComponentEnabled(dvbtChannelScanButton, True)
        If toTuneInput Then
            RefreshSBE(False, False)
        Else
            SetTunerAction(TunerActions.TunerWork_Unknown, False)
        End If

        LogLn("CDVRRecordControl.OnAddStep2Item DONE.")
    End Sub

    ''' <summary>
    ''' A scheduled recording is starting. DVBParam is set for DVB-T items, and the channel icon
    ''' replaces the video, which disposes the preview graph. TunerAction becomes
    ''' ScheduleCaptureStartRequested without waking the control thread, so IsTunerIdle reports
    ''' busy; the scan button is disabled.
    ''' </summary>
    Private Sub OnScheduleItemInitialized(ByVal sender As Object, ByVal e As EventArgs)
        LnLog("OnScheduleItemInitialized...")
        Dim tunerScheduleItem As TunerScheduleItem = CType(sender, TunerScheduleItem)
        If tunerScheduleItem.m_tuner.SupportDVBT() Then
            Me.DVBParam = Me.GetDVBService(tunerScheduleItem)
        End If
        Me.ShowTunerInputSwitchIcon()
        Me.SetTunerAction(TunerActions.TunerWork_ScheduleCaptureStartRequested, False)
        UpdateComponentEnabled(dvbtChannelScanButton, False)
    End Sub

    ''' <summary>
    ''' Scan finished. On success, the input list is rebuilt from the new tuning file; otherwise the
    ''' user is told no channels were found. FinalizeDVBTChannelScan always runs afterwards, and
    ''' clearing the scan flag there ends the progress-polling thread.
    ''' </summary>
    Private Sub OnActionItemScanDVBTDone(ByVal sender As Object, ByVal e As EventArgs)
        Try
            LnLog("OnActionItemScanDVBTDone...")
            UpdateScanDVBTProgress()
            Dim tunerScheduleItem As TunerScheduleItem = CType(sender, TunerScheduleItem)
            Dim channelDetected As Boolean = False
            If tunerScheduleItem.m_tuner.IsScanDVBTSucceeded() Then
                RemoveCaptureInputItemList()
                GetDigitalTvChannelInfoList()  'to update DVBChannelList.
                Me.DVBChannelList = GetCaptureInputItemList()
                channelDetected = True
            End If
            If Not channelDetected Then
                MsgBox(String.Format("The ElvaRia Digital Video Recorder cannot detect any Freeview (DVBT) channels on {0} (tuner {1}).", ActionQueue.Instance(TunerFriendlyID).GetTunerDisplayName(), TunerFriendlyID.ToString) & _
                       vbNewLine & vbNewLine & "Please ensure that a TV antenna is connected to this capture device.", _
                       MsgBoxStyle.Exclamation, _
                       "ElvaRia Digital Video Recorder")
            End If
            System.Threading.Thread.Sleep(200)  'this might be unnecessary. just force waiting a tiny bit before enabling UI buttons. 
        Catch ex As Exception
            LogException(ex)
        Finally
            FinalizeDVBTChannelScan()
            Log("Digital TV scan is complete")
            LogLn("OnActionItemScanDVBTDone done.")
        End Try
    End Sub

    ''' <summary>
    ''' Shared failure path for queue failures, render errors, submit errors and overrun schedules.
    ''' It picks a message by the failed action, removes the channel icon, re-enables controls,
    ''' stops the progress timer and zeroes both sets of progress labels. It then marks the tuner
    ''' idle without waking the control thread. Example: a failed preview of channel X shows
    ''' "Encountered a fatal error to preview X!".
    ''' </summary>
    Private Sub OnActionItemFailed(ByVal sender As Object, ByVal e As EventArgs)
        LnLog("OnActionItemFailed...")
        Dim tunerScheduleItem As TunerScheduleItem = CType(sender, TunerScheduleItem)
        Dim warningMsg As String = String.Format("Encountered a fatal error on {0}!", If(tunerScheduleItem.m_tuner.IsInputExternal, "External Input", tunerScheduleItem.m_tuner.SubChannel))
        Select Case tunerScheduleItem.m_tuner.Action
            Case TunerActions.TunerWork_CaptureStartRequested, TunerActions.TunerWork_ScheduleCaptureStartRequested
                warningMsg = String.Format("Encountered a fatal error to record {0}!", tunerScheduleItem.m_tuner.SubChannel)
            Case TunerActions.TunerWork_PreviewStartRequested
                warningMsg = String.Format("Encountered a fatal error to preview {0}!", tunerScheduleItem.m_tuner.SubChannel)
            Case TunerActions.TunerWork_RenderSBESource
                warningMsg = String.Format("Encountered a fatal error to render {0}!", tunerScheduleItem.m_tuner.SubChannel)
            Case TunerActions.TunerWork_ScanDVBTDeviceRequested
                warningMsg = "Encountered a fatal error to scan FreeView channels!"
        End Select

        UpdateTunerStatusMsg(warningMsg)

        Dim dvbChannel As TunerComboBoxItem = GetDVBChannel(0, tunerScheduleItem.m_tuner.Frequency, tunerScheduleItem.m_tuner.ONID, tunerScheduleItem.m_tuner.TSID, tunerScheduleItem.m_tuner.SID)
        If Not IsNothing(dvbChannel) Then
            dvbChannel.RemoveChannelSwitchControl(Me.previewPanel)
        End If

        UpdateComponentEnabled(manualRecordingGroupBox, True)
        UpdateComponentEnabled(scheduledRecordingGroupBox, True)
        UpdateComponentEnabled(dvbtChannelScanButton, True)

        DisposeRecordingProgressUpdateTimer()
        elapsedTimeCounter = 0
        SetScheduledRecordignBtnVisible(False)
        UpdateRecordingProgress(0)
        SetProgressLimitLabel(0)

        Me.tunerInputComboBoxUC.SetTunerActionDone(TunerInputStates.Previewing)
        SetTunerAction(TunerActions.TunerWork_Unknown, False)
    End Sub

    ''' <summary>
    ''' Stores the newly valid SBE profile and, for DVB-T, the matching service, then signals the
    ''' control thread to render. A profile equal to the current one is logged but still rendered
    ''' again.
    ''' </summary>
    Private Sub OnValidSBEProfileUpdated(ByVal sender As Object, ByVal e As EventArgs)
        LnLog("OnValidSBEProfileUpdated...")
        Log("TunerAction: " & TunerAction.ToString)
        Dim tunerScheduleItem As TunerScheduleItem = CType(sender, TunerScheduleItem)
        If tunerScheduleItem.m_tuner.SBEProfile.Equals(Me.SBEProfile) Then
            Log("same sbe profile: " & tunerScheduleItem.m_tuner.SBEProfile)
        End If
        If tunerScheduleItem.m_tuner.SupportDVBT Then
            Me.DVBParam = GetDVBService(tunerScheduleItem)
        End If

        Me.SBEProfile = tunerScheduleItem.m_tuner.SBEProfile
        SetTunerAction(TunerActions.TunerWork_RenderSBESource, True)
    End Sub

    ''' <summary>
    ''' These OnSubmit methods run on the control thread and turn the current action into a queued
    ''' Tuner item through SubmitTunerAction.
    ''' </summary>
    Private Sub OnSubmitCaptureStartRequest()
        SubmitTunerAction(TunerActions.TunerWork_CaptureStartRequested)
    End Sub

    Private Sub OnSubmitCaptureStopRequest()
        SubmitTunerAction(TunerActions.TunerWork_CaptureStopRequested)
    End Sub

    ''' <summary>
    ''' The preview graph is disposed before the scan request is sent.
    ''' </summary>
    Private Sub OnSubmitDVBScanRequest()
        Me.DisposeSBERenderGraph()
        SubmitTunerAction(TunerActions.TunerWork_ScanDVBTDeviceRequested)
    End Sub

    ''' <summary>
    ''' Shows the channel icon, which also disposes the preview graph, before the new preview is
    ''' requested.
    ''' </summary>
    Private Sub OnSubmitPreviewStartRequest()
        Me.ShowTunerInputSwitchIcon()
        SubmitTunerAction(TunerActions.TunerWork_PreviewStartRequested)
    End Sub

    Private Sub OnSubmitPreviewStopRequest()
        SubmitTunerAction(TunerActions.TunerWork_PreviewStopRequested)
    End Sub

    ''' <summary>
    ''' Records the service-stop state without waking the control thread. IsTunerIdle then reports
    ''' busy, and ContinueToTune names the stopped service, so tuning, scanning and recording stay
    ''' blocked while this state lasts.
    ''' </summary>
    Public Sub OnEventDVRServiceStop(ByVal sender As Object, ByVal e As EventArgs)
        SetTunerAction(TunerActions.DVRService_Stop, False)
        UpdateComponentEnabled(dvbtChannelScanButton, False)
        UpdateComponentEnabled(sbeRenderRefreshButton, False)
        UpdateComponentEnabled(manualRecordingGroupBox, False)
        UpdateComponentEnabled(scheduledRecordingGroupBox, False)
    End Sub

    Private Sub OnTunerComboBoxAccessDenied(ByVal sender As Object, ByVal e As MessageEventArgs)
        UpdateTunerStatusMsg(e.value)
    End Sub

    ''' <summary>
    ''' Raised through the shared CDVRMultipleCaptureDevices event with the free space. It stores
    ''' the value for ContinueToTune's message, under the lock that EnoughHDSpace reads. Nothing in
    ''' this class sets IsLowHDSpace back to False.
    ''' </summary>
    Private Sub OnLowHDSpaceEvent(ByVal lowHDSpace As ULong)
        SyncLock LowHDSpaceSyncObj
            LnLog("OnLowHDSpaceEvent...")
            Me.IsLowHDSpace = True
            Me.HDSpace = lowHDSpace
        End SyncLock
    End Sub

    ''' <summary>
    ''' Thin wrappers over the CV247Utility component helpers.
    ''' </summary>
    Private Sub UpdateComponentText(ByVal cmp As Control, ByVal msg As String)
        CV247Utility.Instance().UpdateComponentText(cmp, msg)
    End Sub

    ''' <summary>
    ''' Enables or disables both manual-recording buttons together.
    ''' </summary>
    Private Sub UpdateManualRecordingGroupBox(ByVal toEnable As Boolean)
        CV247Utility.Instance().UpdateComponentEnable(startManualRecordButton, toEnable)
        CV247Utility.Instance().UpdateComponentEnable(stopManualRecordButton, toEnable)
    End Sub

    Private Sub UpdateComponentEnabled(ByVal cmp As Control, ByVal toEnable As Boolean)
        CV247Utility.Instance().UpdateComponentEnable(cmp, toEnable)
    End Sub

    Private Delegate Sub RenderSBESource(ByVal guiComponent As Panel)
    ''' <summary>
    ''' Builds the preview on the UI thread; when called from the control thread, it calls itself
    ''' again through a blocking Invoke. Without a tuned item the tuner goes idle. Otherwise it
    ''' checks the profile, removes the channel icon and replaces the graph while the desktop is on.
    ''' It then restores the UI for a running scheduled or manual recording, or for an idle preview.
    ''' Errors during the build dispose the graph and go through OnActionItemFailed, and the refresh
    ''' button is re-enabled in every case.
    ''' </summary>
    Private Sub OnRenderSBESource(ByVal tunerPreviewPanel As Panel)
        Try
            If tunerPreviewPanel.InvokeRequired Then
                tunerPreviewPanel.Invoke(New Action(Of Panel)(AddressOf OnRenderSBESource), New Object() {tunerPreviewPanel})
                Exit Sub
            End If

            LnLog("OnRenderSBESource...")

            Dim tunedTuner As Tuner = ActionQueue.Instance(TunerFriendlyID).GetItemWithValidSBEProfile()
            Log(If(IsNothing(tunedTuner), "tunedTuner is null.", "tunedTuner is not null"))
            If IsNothing(tunedTuner) Then
                SetTunerAction(TunerActions.TunerWork_Unknown, False)
                Exit Sub
            End If
            Log(tunedTuner.ToString)
            UpdateTunerStatusMsg(String.Format("Rendering {0}...", tunedTuner.SubChannel))

            IsExternalInput()

            Try
                If Not IsValidSBEProfile() Then
                    Log("detected an invalid SBE profile.")
                    MsgBox("The ElvaRia Digital Video Recorder encountered an fatal error to render video renderer.", MsgBoxStyle.Critical, Me.Name)
                    Exit Sub
                End If

                Dim tunerInputWrapper As TunerComboBoxItem = GetTunerInputWrapper()
                If Not IsNothing(tunerInputWrapper) Then
                    tunerInputWrapper.RemoveChannelSwitchControl(Me.previewPanel)
                End If
                DisposeSBERenderGraph()

                Log("WindowsDesktopOn: " & WindowsDesktopOn.ToString)
                ' While the logon screen is up, or after a remote disconnect, no graph is built,
                ' but the UI below is still updated.
                If WindowsDesktopOn Then
                    Dim toRenderInput As TunerInput = TunerInput.VideoInputDVBT
                    ' The graph draws into the panel's window handle and reads the time-shift file
                    ' named by the SBE profile in the tuner's capture directory.
                    Me.timeShiftSourceGraph = CaptureAndConvert.GraphCreator.CreateSBESourceGraph(ApplicationSource.DVR, tunerPreviewPanel.Handle, TunerFriendlyID, toRenderInput)
                    Me.timeShiftSourceGraph.CaptureFilename = IO.Path.Combine(DirectShowUtils.Instance().GetTunerCaptureDiretory(TunerFriendlyID).FullName, Me.SBEProfile)

                    Me.timeShiftSourceGraph.Build()
                    Me.timeShiftSourceGraph.SetPreviewMute(IsTunerMute())

                    'Register event handlers for events listing by DirectShowLib.EventCode
                    Me.timeShiftSourceGraph.EventCallback = AddressOf Me.OnDShowEvent
                    ' Notifies the form if a fatal error happened
                    Me.timeShiftSourceGraph.FailureCallback = AddressOf Me.OnDShowFatalError
                    ' The callbacks are attached before Start, so events from the running graph
                    ' reach OnDShowEvent and OnDShowFatalError.
                    Me.timeShiftSourceGraph.Start()
                End If

                Me.previewChannel = If(Not IsNothing(tunedTuner), tunedTuner.SubChannel, String.Empty)
                Log("previewChannel: " & Me.previewChannel)
                tunerInputComboBoxUC.SetTunerActionDone(TunerInputStates.Previewing)

                Dim tooltip As String = Me.previewChannel & " - Freeview (DVBT)"
                If IsExternalInput() Then
                    tooltip = "Composite Input"
                End If
                SetTooltip(previewPanel, tooltip)

                Log(tunedTuner.ToString)
                If tunedTuner.IsTunerScheduleCapturingStarted Then
                    ' Hours come from TotalHours, so a 25-hour schedule shows 25 hours as its
                    ' limit. A length of 1:30:15 shows 01h 30m 15s.
                    Dim tspanLimit As TimeSpan = tunedTuner.StopTimeValue.Subtract(tunedTuner.StartTimeValue)
                    SetProgressLimitLabel(CInt(Math.Floor(tspanLimit.TotalHours)), tspanLimit.Minutes, tspanLimit.Seconds)
                    UpdateTunerStatusMsg("Recording until " & tunedTuner.StopTimeValue.ToLongTimeString & ", " & tunedTuner.StopTimeValue.ToShortDateString)
                    UpdateComponentEnabled(manualRecordingGroupBox, False)
                    UpdateComponentEnabled(dvbtChannelScanButton, False)

                    DisposeRecordingProgressUpdateTimer()
                    ' Restarts the once-a-second progress callback at once (due time 0), with the
                    ' tuner as state.
                    recordingProgressUpdateTimer = New Threading.Timer(AddressOf recordingProgressUpdateTimer_Elapsed, tunedTuner, 0, 1000)
                    elapsedTimeCounter = 0
                    SetScheduledRecordignBtnVisible(True)

                    If Not IsNothing(tunedTuner) Then
                        Dim dvbChannel As TunerComboBoxItem = GetDVBChannel(0, tunedTuner.Frequency, tunedTuner.ONID, tunedTuner.TSID, tunedTuner.SID)
                        If Not IsNothing(dvbChannel) Then
                            Me.tunerInputComboBoxUC.SelectTunerInput(dvbChannel, False)
                        End If
                    End If

                    ' Recorded without a signal; this state only marks the tuner busy for the UI
                    ' checks.
                    SetTunerAction(TunerActions.TunerWork_ScheduleCaptureStartRequested, False)
                ElseIf tunedTuner.IsTunerManualCapturingStarted Then
                    ' Resumes the manual-recording UI for a capture that is already running, with
                    ' the counter at the elapsed seconds plus one. Example: a start 125.4 s ago
                    ' gives CInt 125, so the counter starts at 126. With userClicked False, no
                    ' checks run and no new capture request is signalled.
                    StartManualCapture(False, CInt(New TimeSpan(Now.Ticks - tunedTuner.StartTimeActualValue.Ticks).TotalSeconds) + 1)
                Else
                    UpdateTunerStatusMsg("Ready ...")
                    UpdateComponentEnabled(manualRecordingGroupBox, True)
                    UpdateComponentEnabled(startManualRecordButton, True)
                    UpdateComponentEnabled(scheduledRecordingGroupBox, True)
                    UpdateComponentEnabled(dvbtChannelScanButton, True)
                    SetTunerAction(TunerActions.TunerWork_Unknown, False)
                End If
            Catch ex As Exception
                LogException(ex)
                DisposeSBERenderGraph()
                OnActionItemFailed(New TunerScheduleItem() With {.m_tuner = tunedTuner, .tunerFriendlyID = TunerFriendlyID}, Nothing)
            End Try
        Catch ex As Exception
            LogException(ex)
        Finally
            UpdateComponentEnabled(sbeRenderRefreshButton, True)
            LogLn("OnRenderSBESource DONE.")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a Tuner request and raises AddTunerAction with it. The start is the utility's action
    ''' offset and the stop is five seconds later, both as ISO 8601 strings. Tuning fields stay zero
    ''' and the source stays composite unless a DVB-T input is active and the action is neither a
    ''' scan nor a preview stop. A scan always uses the DVB-T source and the TuningDVBTStart state.
    ''' Any exception reports the action as failed.
    ''' </summary>
    Private Sub SubmitTunerAction(ByVal m_tunerAction As TunerActions)
        Dim tunerItem As Tuner = Nothing

        Try
            LnLog("SubmitTunerAction...")
            Log("tunerAction: " & m_tunerAction.ToString)

            ' Points the utility at the same log writer that this control's logging uses.
            CV247Utility.Instance().LogFile = Utilities.Logger.logWriter

            Dim startDateTimeOffset As DateTime = CV247Utility.Instance().GetDVRStartActionDateTimeOffset()
            Dim stopDateTimeOffset As DateTime = startDateTimeOffset.AddSeconds(5)
            Dim videoSource As TunerInput = TunerInput.VideoInputComposite
            Dim freq As Integer = 0
            Dim onid As Integer = 0
            Dim tsid As Integer = 0
            Dim sid As Integer = 0
            Dim audioId As Integer = 0
            Dim videoId As Integer = 0
            Dim subChannel As String = String.Empty

            If m_tunerAction = TunerActions.TunerWork_ScanDVBTDeviceRequested Then
                'toScan DVBT channels no external input. Therefore no need to specify tuner input here. 
                videoSource = TunerInput.VideoInputDVBT
            End If

            If Not IsExternalInput() AndAlso
                m_tunerAction <> TunerActions.TunerWork_ScanDVBTDeviceRequested AndAlso
                m_tunerAction <> TunerActions.TunerWork_PreviewStopRequested Then
                videoSource = TunerInput.VideoInputDVBT
                freq = CInt(DVBParam.Frequency)
                onid = GetOriginalNetworkId()
                tsid = GetTransportStreamId()
                sid = GetServiceId()
                audioId = CInt(GetAudioId())
                videoId = CInt(GetVideoId())
                subChannel = DVBParam.ChannelName
            End If

            Dim state As TunerWorkStates = TunerWorkStates.TunerIdle
            If m_tunerAction = TunerActions.TunerWork_ScanDVBTDeviceRequested Then
                state = TunerWorkStates.TuningDVBTStart
            End If

            tunerItem = New Tuner With {.Action = m_tunerAction, .VideoSource = videoSource _
                                                , .Frequency = freq, .ONID = onid, .TSID = tsid, .SID = sid, .AudioID = audioId, .VideoID = videoId _
                                                , .StartTime = CV247Utility.Instance().ToDateTimeString_ISO8601(startDateTimeOffset), .StopTime = CV247Utility.Instance().ToDateTimeString_ISO8601(stopDateTimeOffset) _
                                                , .SubChannel = subChannel, .SBEProfile = String.Empty _
                                                , .Status = state _
                                                }
            Dim enqueuedTunerItem As New TunerScheduleItem() With {.m_tuner = tunerItem, .tunerFriendlyID = TunerFriendlyID}
            LnLog("Raising AddTunerAction...")
            RaiseEvent AddTunerAction(enqueuedTunerItem, EventArgs.Empty)
            LogLn("SubmitTunerAction DONE.")
        Catch ex As Exception
            LogException(ex)
            ' If the exception came before the Tuner was built, an item with just the action
            ' stands in for it.
            If IsNothing(tunerItem) Then
                tunerItem = New Tuner With {.Action = m_tunerAction, .SubChannel = String.Empty}
            End If
            OnActionItemFailed(New TunerScheduleItem() With {.m_tuner = tunerItem, .tunerFriendlyID = TunerFriendlyID}, Nothing)
        End Try
    End Sub

#End Region 'Tuner main thread and its major tasks.

#Region "Tuner resources."

    ''' <summary>
    ''' Support is decided from the tuner's name through DirectShowUtils.
    ''' </summary>
    Public Function IsTunerSupportDVBTTV() As Boolean
        Return DirectShowUtils.Instance().TunerSupportDVBT(ActionQueue.Instance(TunerFriendlyID).GetTunerName())
    End Function

    Public Function IsTunerSupportExternalInput() As Boolean
        Return ActionQueue.Instance(TunerFriendlyID).IsTunerSupportExternalInput()
    End Function

    ''' <summary>
    ''' Stops and disposes the preview graph if one exists, then blacks out the panel. The refresh
    ''' button is disabled in every case, and errors are only logged.
    ''' </summary>
    Private Sub DisposeSBERenderGraph()
        Try
            If Not IsNothing(Me.timeShiftSourceGraph) Then
                Me.timeShiftSourceGraph.Stop()
                Me.timeShiftSourceGraph.Dispose()
                Me.timeShiftSourceGraph = Nothing
                CV247Utility.Instance().UpdateComponentBackColor(Me.previewPanel, Color.Black)
            End If
            UpdateComponentEnabled(sbeRenderRefreshButton, False)
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes both timers and clears the manual timer field afterwards.
    ''' </summary>
    Public Sub DisposeTimers()
        DisposeRecordingProgressUpdateTimer()
        If Not IsNothing(manualRecordingTimer) Then
            Me.manualRecordingTimer.Dispose()
            Me.manualRecordingTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Nothing in DVBParam marks the composite input; InitDVBTChannelScan also sets it to Nothing
    ''' while scanning.
    ''' </summary>
    Private Function IsExternalInput() As Boolean
        Return (IsNothing(Me.DVBParam))
    End Function

    ''' <summary>
    ''' Returns the channel name for DVB-T, otherwise the composite input's enum name.
    ''' </summary>
    Private Function GetTunerInutDisplay() As String
        Return If(Not IsExternalInput(), Me.DVBParam.ChannelName, TunerInput.VideoInputComposite.ToString)
    End Function

    ''' <summary>
    ''' Only an empty profile name is invalid.
    ''' </summary>
    Public Function IsValidSBEProfile() As Boolean
        Return (Not Me.SBEProfile.Equals(String.Empty))
    End Function

#End Region

#Region "DVB-T Channel Scanning"

    ''' <summary>
    ''' Finds the combo-box entry for a set of tuning values. TunerWork_PreviewExternalStart returns
    ''' a fresh entry for tuner 1 with no input. All-zero values return the composite entry, or
    ''' Nothing if there is none. Otherwise the service is resolved from the tuning XML, and the
    ''' first DVB entry whose service equals it is returned; no match gives Nothing. DVBChannelList
    ''' must already be loaded.
    ''' </summary>
    Public Function GetDVBChannel(ByVal countryCode As Integer, ByVal freq As Integer, ByVal onid As Integer, ByVal tsid As Integer, ByVal sid As Integer _
                                   , Optional ByVal tunerAction As TunerActions = TunerActions.TunerWork_PreviewStartRequested) As TunerComboBoxItem
        If tunerAction = TunerActions.TunerWork_PreviewExternalStart Then
            Return New TunerComboBoxItem(1, Nothing)
        End If
        If (freq = 0 AndAlso onid = 0 AndAlso tsid = 0 AndAlso sid = 0) Then
            Dim compositeItem As ChannelToVideoInputMap = DVBChannelList.Find(Function(p1) p1.VideoInputObj.vi = TunerInput.VideoInputComposite)
            If IsNothing(compositeItem) Then Return Nothing
            Return compositeItem.VideoInputObj
        Else
            Dim xmlFile As String = DirectShowUtils.Instance().GetFreeViewXMLFileInfo(CaptureAndConvert.ApplicationSource.DVR, TunerFriendlyID).FullName
            Dim m_dvbService As ICVTunerInput = CV247Utility.Instance().GetDVBServiceByTuningParam(CaptureAndConvert.ApplicationSource.DVR, TunerInput.VideoInputDVBT, freq, onid, tsid, sid, TunerFriendlyID, Nothing, xmlFile, Nothing)
            If Not IsNothing(m_dvbService) Then
                For Each item As ChannelToVideoInputMap In DVBChannelList
                    If item.VideoInputObj.GetType() Is GetType(TunerComboBoxItem) Then
                        Dim m_tunerComboBoxItem As TunerComboBoxItem = item.VideoInputObj
                        If Not m_tunerComboBoxItem.IsExternalInput AndAlso m_tunerComboBoxItem.TunerInputDVBService.Equals(m_dvbService) Then
                            Return m_tunerComboBoxItem
                        End If
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the panel tooltip and reports the new text along with the tuner id.
    ''' </summary>
    Private Sub SetTooltip(ByVal guiComp As Control, ByVal newTTValue As String)
        ToolTipHelper.SetToolTip(guiComp, newTTValue)
        RaiseEvent OnTooltipContentUpdate(TunerFriendlyID, newTTValue)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, calling itself again through Invoke when needed. A missing progress
    ''' file leaves the shown figures unchanged.
    ''' </summary>
    Private Sub UpdateScanDVBTProgress()
        If previewPanel.InvokeRequired Then
            previewPanel.Invoke(New Action(AddressOf UpdateScanDVBTProgress), New Object(-1) {})
            Exit Sub
        End If
        Dim scanProgress As XmlDVRScanDVBTProgress = CV247Utility.Instance().ReadXmlDVRScanDVBTProgress(Me.TunerFriendlyID)
        If Not IsNothing(scanProgress) Then
            Me.scanDonePercentage = scanProgress.ScanProgress.ToString()
            Log("scanDonePercentage : " & Me.scanDonePercentage.ToString())
            Me.numScanedChannels = scanProgress.NumberOfChannelsFound.ToString()
            previewPanel.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' When all four values are above zero, that channel is used; otherwise the current input is.
    ''' That means composite when DVBParam is Nothing, else the current service's values. Partly
    ''' filled values, such as a frequency alone, fall through to the current input.
    ''' </summary>
    Private Function GetTunerInputWrapper(Optional ByVal freq As Integer = 0, Optional ByVal onid As Integer = 0, Optional ByVal tsid As Integer = 0, Optional ByVal sid As Integer = 0) As TunerComboBoxItem
        Dim tunerInputWrapper As TunerComboBoxItem = Nothing
        If freq > 0 AndAlso onid > 0 AndAlso tsid > 0 AndAlso sid > 0 Then
            tunerInputWrapper = GetDVBChannel(0, freq, onid, tsid, sid)
        ElseIf IsExternalInput() Then
            tunerInputWrapper = GetDVBChannel(0, 0, 0, 0, 0)
        Else
            tunerInputWrapper = GetDVBChannel(0, CInt(DVBParam.Frequency), GetOriginalNetworkId(), GetTransportStreamId(), GetServiceId())
        End If
        Return tunerInputWrapper
    End Function

    'show permanent DVBT channel icon on previewPanel
    Private Sub ShowTunerInputSwitchIcon()
        ' Shows the channel icon centred over the preview in place of video, after disposing the
        ' graph. Example: a 400 x 300 panel puts the 100 x 100 icon at (150, 100). Without a
        ' matching entry nothing is shown.
        Me.DisposeSBERenderGraph()
        Dim tunerInputWrapper As TunerComboBoxItem = GetTunerInputWrapper()
        If IsNothing(tunerInputWrapper) Then Exit Sub
        Dim transParantPanel1 As New TransparantPanel()
        transParantPanel1.ChannelIconToTune = tunerInputWrapper.GetIcon_ChannelSwitch
        transParantPanel1.ChannelIconKey = tunerInputWrapper.ChannelIconResource
        transParantPanel1.Size = New Size(100, 100)
        transParantPanel1.Location = New Point((previewPanel.Width - transParantPanel1.Width) / 2, (previewPanel.Height - transParantPanel1.Height) / 2)
        tunerInputWrapper.LoadChannelSwitchControl(previewPanel, transParantPanel1)
        transParantPanel1.Show()
    End Sub

    ''' <summary>
    ''' Only a stored "1" means muted by default; a missing value or a read error gives False.
    ''' </summary>
    Private Function IsDVRSoundMuteByDefault() As Boolean
        Dim toMute As Boolean = False
        Try
            Dim regValue As String = Utilities.RegistryEditor.Instance().Read("DVRMuteSound")
            If Not IsNothing(regValue) AndAlso regValue = "1" Then
                toMute = True
            Else
                toMute = False
            End If
        Catch
        End Try
        Return toMute
    End Function

    Public Function IsTunerMute() As Boolean
        Return (Me.muteSoundCheckBox.Checked)
    End Function

    ''' <summary>
    ''' Changing the box runs its CheckedChanged handler, which applies the mute to the graph and
    ''' may ask about the default.
    ''' </summary>
    Public Sub SetTunerMute(ByVal mute As Boolean)
        Me.muteSoundCheckBox.Checked = mute
    End Sub

    ''' <summary>
    ''' Starts a scan after three checks. First, the tuner must be idle with no schedule due soon
    ''' (disk space is not checked); second, no scheduled item may be queued; third, the tuner must
    ''' support DVB-T. A failure shows a dialog or a status message, as displayDialogue chooses. On
    ''' success it disables the other controls, clears the rescan warning and the counters, drops
    ''' DVBParam and signals the control thread. It then starts the progress-reader thread with
    ''' resetScanProgress.
    ''' </summary>
    Private Function InitDVBTChannelScan(ByVal resetScanProgress As Boolean, Optional ByVal displayDialogue As Boolean = True) As Boolean
        LnLog("InitDVBTChannelScan...")
        Dim tune1 As String = String.Empty
        Dim tune2 As String = String.Empty
        If Not ContinueToTune(True, True, False, tune1, tune2) Then
            Log(tune1)
            If displayDialogue Then
                MsgBox(tune2, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
            Else
                UpdateTunerStatusMsg(tune1)
            End If
            Return False
        End If

        If Not IsNothing(ActionQueue.Instance(TunerFriendlyID).GetNextScheduleItem()) Then
            If displayDialogue Then
                MsgBox(String.Format("The ElvaRia Digital Video Recorder detected schedule recordings in the queue." & vbNewLine & vbNewLine & _
                                     "Please remove all scheduled items before scanning {0} channels.", "Freeview (DVBT)"), _
                       MsgBoxStyle.Exclamation, "Digital Video Recording")
            Else
                UpdateTunerStatusMsg("Remove all scheduled items before scanning.")
            End If
            Return False
        End If

        If Not IsTunerSupportDVBTTV() Then
            Dim tunerName As String = ActionQueue.Instance(TunerFriendlyID).GetTunerDisplayName()
            If displayDialogue Then
                MsgBox(String.Format("The ElvaRia Digital Video Recorder detected {0} (tuner {1}) does not support {2}.", tunerName, TunerFriendlyID.ToString, "Freeview (DVBT)"),
                  MsgBoxStyle.Exclamation, "Digital Video Recording")
            Else
                UpdateTunerStatusMsg(String.Format("This TV tuner hardware doesn't support {0}.", "Freeview (DVBT)"))
            End If
            Return False
        End If

        scanningDigitalTv = True
        UpdateComponentEnabled(dvbtChannelScanButton, False)
        UpdateComponentEnabled(sbeRenderRefreshButton, False)
        UpdateComponentEnabled(manualRecordingGroupBox, False)
        UpdateComponentEnabled(scheduledRecordingGroupBox, False)
        Me.legacyTuningXmlFileMsg = String.Empty
        scanDonePercentage = "0"
        numScanedChannels = "0"
        tunerInputComboBoxUC.SetTunerActionDone(TunerInputStates.Scanning)
        Me.DVBParam = Nothing
        SetTunerAction(TunerActions.TunerWork_ScanDVBTDeviceRequested, True)
        SetTooltip(Me.previewPanel, "")

        Utilities.ThreadFactory.CreateThread(AddressOf OnReadScanDVBTProgress).Start(resetScanProgress)
        Return True
    End Function

    ''' <summary>
    ''' Returns the UI to idle after a scan. Start recording is enabled only if a tuned item with a
    ''' valid profile exists. The tuner is marked idle without a signal, the scan flag is cleared
    ''' and the progress file is deleted; deletion errors are only logged.
    ''' </summary>
    Private Sub FinalizeDVBTChannelScan()
        LnLog("FinalizeDVBTChannelScan...")
        UpdateComponentEnabled(dvbtChannelScanButton, True)
        UpdateComponentEnabled(sbeRenderRefreshButton, True)
        UpdateComponentEnabled(manualRecordingGroupBox, True)
        UpdateComponentEnabled(scheduledRecordingGroupBox, True)
        Dim tuningTuner As Tuner = ActionQueue.Instance(TunerFriendlyID).GetItemWithValidSBEProfile()
        UpdateComponentEnabled(startManualRecordButton, Not IsNothing(tuningTuner))
        UpdateTunerStatusMsg("Ready ...")
        tunerInputComboBoxUC.SetTunerActionDone(TunerInputStates.Idle)
        SetTunerAction(TunerActions.TunerWork_Unknown, False)
        scanningDigitalTv = False
        Try
            Dim fileinfo As System.IO.FileInfo = CV247Utility.Instance().GetTunerScanDVBTProgressFile(CV247Utility.Instance().GetCVDVRFileWatchDirectory().FullName, TunerFriendlyID)
            If fileinfo.Exists Then
                fileinfo.Delete()
            End If
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

#End Region

#Region "Remove all scheduled items on Windows Desktop session off"
    Private WMIStartWatcher As ManagementEventWatcher
    Private WMIStopWatcher As ManagementEventWatcher
    ''' <summary>
    ''' Two WMI watchers poll every second for process creation and deletion. Only LogonUI.exe
    ''' matters here, and it toggles WindowsDesktopOn.
    ''' </summary>
    Private Sub RegisterWindowsProcessInstanceEvent()
        Dim WMIStartQuery As New WqlEventQuery("__InstanceCreationEvent", New TimeSpan(0, 0, 1), "TargetInstance isa ""Win32_Process""")
        WMIStartWatcher = New ManagementEventWatcher(WMIStartQuery)
        WMIStartWatcher.Start()
        AddHandler WMIStartWatcher.EventArrived, AddressOf OnStartEventArrived
        Dim WMIStopQuery As New WqlEventQuery("__InstanceDeletionEvent", New TimeSpan(0, 0, 1), "TargetInstance isa ""Win32_Process""")
        WMIStopWatcher = New ManagementEventWatcher(WMIStopQuery)
        WMIStopWatcher.Start()
        AddHandler WMIStopWatcher.EventArrived, AddressOf OnStopEventArrived
    End Sub
    ''' <summary>
    ''' When the logon UI starts, WindowsDesktopOn goes False, and OnRenderSBESource then builds no
    ''' graph.
    ''' </summary>
    Private Sub OnStartEventArrived(ByVal sender As Object, ByVal e As System.Management.EventArrivedEventArgs)
        Dim instanceUsername As String = CStr(CType(e.NewEvent("TargetInstance"), ManagementBaseObject)("Name"))
        If instanceUsername.Equals("LogonUI.exe") Then
            WindowsDesktopOn = False
            Log("LogonUI.exe, WindowsDesktopOn: " & WindowsDesktopOn.ToString)
        End If
    End Sub
    ''' <summary>
    ''' When the logon UI ends, rendering is turned back on.
    ''' </summary>
    Private Sub OnStopEventArrived(ByVal sender As Object, ByVal e As System.Management.EventArrivedEventArgs)
        Dim instanceUsername As String = CStr(CType(e.NewEvent("TargetInstance"), ManagementBaseObject)("Name"))
        If instanceUsername.Equals("LogonUI.exe") Then
            WindowsDesktopOn = True
            Log("LogonUI.exe, WindowsDesktopOn: " & WindowsDesktopOn.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Starts True. The logon UI or a remote disconnect clears it, only the end of the logon UI
    ''' process sets it again, and OnRenderSBESource reads it.
    ''' </summary>
    Private Property WindowsDesktopOn As Boolean = True
    ''' <summary>
    ''' Session changes are logged; of them, only RemoteDisconnect changes WindowsDesktopOn.
    ''' </summary>
    Private Sub SystemEvents_SessionSwitch(ByVal sender As Object, ByVal e As SessionSwitchEventArgs)
        If e.Reason = SessionSwitchReason.SessionLock Then
            Log("SessionLock")
        ElseIf e.Reason = SessionSwitchReason.SessionUnlock Then
            Log("SessionUnlock")
        ElseIf e.Reason = SessionSwitchReason.SessionLogon Then
            Log("SessionLogon")
        ElseIf e.Reason = SessionSwitchReason.SessionLogoff Then
            Log("SessionLogoff")
        ElseIf e.Reason = SessionSwitchReason.ConsoleConnect Then
            Log("ConsoleConnect")
        ElseIf e.Reason = SessionSwitchReason.ConsoleDisconnect Then
            Log("ConsoleDisconnect")
        ElseIf e.Reason = SessionSwitchReason.RemoteConnect Then
            Log("RemoteConnect")
        ElseIf e.Reason = SessionSwitchReason.RemoteDisconnect Then
            Log("RemoteDisconnect")
            WindowsDesktopOn = False
        ElseIf e.Reason = SessionSwitchReason.SessionRemoteControl Then
            Log("SessionRemoteControl")
        End If
    End Sub

#End Region

#Region "Scheduling"
    Private Shared _syncLockObj As New Object
    Private Shared _subtitlesCanBeRecordNotified As Boolean = False
    Private Property IsLowHDSpace As Boolean = False
    Private Property HDSpace As ULong = 0
    ''' <summary>
    ''' Shared by all tuners, because the low-disk event and its fields are updated outside the UI
    ''' thread.
    ''' </summary>
    Private Shared LowHDSpaceSyncObj As New Object
    ''' <summary>
    ''' Reads the low-disk flag under the shared lock; the result is False after any low-space
    ''' event.
    ''' </summary>
    Private Function EnoughHDSpace() As Boolean
        Dim hasEnough As Boolean
        SyncLock LowHDSpaceSyncObj
            hasEnough = Not IsLowHDSpace
        End SyncLock
        Return hasEnough
    End Function

    ''' <summary>
    ''' Requests a preview rebuild when a tuned item is ready for rendering and no schedule is
    ''' coming soon (the message says 30 seconds). A refusal shows a dialog or a status line, as
    ''' displayWarningMsg chooses, and returns. Otherwise the refresh button is disabled and the
    ''' control thread is signalled with RenderSBESource.
    ''' </summary>
    Private Sub RefreshSBE(Optional ByVal displayWarningMsg As Boolean = True, Optional ByVal checkTunerState As Boolean = True)
        Try
            Dim FailureReason As String = String.Empty
            Dim userMessage As String = String.Empty
            Dim toRebuiltSBE As Boolean = True

            'check sbe profile value of next schedule item
            Dim tunedTuner As Tuner = ActionQueue.Instance(TunerFriendlyID).GetItemWithValidSBEProfile()
            If IsNothing(tunedTuner) OrElse Not tunedTuner.IsTunerReadyForRender Then
                FailureReason = "TV tuner is not switched to a valid source."
                toRebuiltSBE = False
            End If
            If toRebuiltSBE AndAlso (Not IsNothing(ActionQueue.Instance(TunerFriendlyID).GetScheduleItems_CommingSoon())) Then
                FailureReason = String.Format("a schedule recording will start in less than {0} seconds.", 30)
                toRebuiltSBE = False
            End If

            If Not toRebuiltSBE AndAlso Not FailureReason.Equals(String.Empty) Then
                userMessage = "The ElvaRia Digital Video Recorder detected that " & FailureReason
                Log(FailureReason)
                If displayWarningMsg Then
                    MsgBox(userMessage, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Else
                    UpdateTunerStatusMsg(CV247Utility.Instance().UppercaseFirstLetter(FailureReason))
                End If
                Exit Sub
            End If

            'R1: no tuner action is running. otherwise the request is not honored. 
            UpdateComponentEnabled(sbeRenderRefreshButton, False)
            SetTunerAction(TunerActions.TunerWork_RenderSBESource, True)

        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

#End Region

#Region "Tuner properties relative to synchonous main thread."
    ''' <summary>
    ''' Uses a reader lock with a 10-second timeout. If acquiring fails, the exception is logged and
    ''' TunerWork_Unknown is returned, so the tuner then reads as idle. The lock is released only if
    ''' it is held.
    ''' </summary>
    Public Function GetTunerAction() As TunerActions
        Try
            TunerActionRWLock.AcquireReaderLock(10000)
            Return TunerAction
        Catch ex As Exception
            LogException(ex)
            Return TunerActions.TunerWork_Unknown
        Finally
            If Not IsNothing(TunerActionRWLock) AndAlso TunerActionRWLock.IsReaderLockHeld Then
                TunerActionRWLock.ReleaseReaderLock()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Signals the control thread to submit a preview-stop request.
    ''' </summary>
    Public Sub StopTunerPreviewing()
        SetTunerAction(TunerActions.TunerWork_PreviewStopRequested, True)
    End Sub
    ''' <summary>
    ''' Writes the action under the writer lock. toSet True wakes the control thread to act on it;
    ''' False only records a state that IsTunerIdle and the other checks read.
    ''' </summary>
    Private Sub SetTunerAction(ByVal newValue As TunerActions, Optional ByVal toSet As Boolean = True)
        Try
            TunerActionRWLock.AcquireWriterLock(10000)
            TunerAction = newValue
            If (toSet) Then _queueEvent.Set()
        Catch ex As Exception
            LogException(ex)
        Finally
            If Not IsNothing(TunerActionRWLock) AndAlso TunerActionRWLock.IsWriterLockHeld Then
                TunerActionRWLock.ReleaseWriterLock()
            End If
        End Try
    End Sub
#End Region

#Region "GUI properties"
    ''' <summary>
    ''' With userClicked True, the busy, schedule and disk checks run and the capture request is
    ''' signalled. Without it (resuming a running capture), no checks run and the action is only
    ''' recorded. The counter starts at initialElapsedTimeCounter and the target is set. The limit
    ''' labels are hidden, since a manual recording has no planned length.
    ''' </summary>
    Private Sub StartManualCapture(ByVal userClicked As Boolean, Optional ByVal initialElapsedTimeCounter As Integer = 0)
        Try
            LnLog("=================================================")
            Log("User requested a manual recording on " & ActionQueue.Instance(TunerFriendlyID).TunerDisplayName)
            Dim FailureReason As String = String.Empty
            Dim userMessage As String = String.Empty
            Dim toStartCapture As Boolean = True

            If userClicked Then
                toStartCapture = ContinueToTune(True, True, True, FailureReason, userMessage)
            End If

            If Not toStartCapture Then
                Log(FailureReason)
                MsgBox(userMessage, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Exit Sub
            End If

            UpdateComponentEnabled(manualRecordingGroupBox, True)
            UpdateComponentEnabled(startManualRecordButton, False)
            UpdateComponentEnabled(dvbtChannelScanButton, False)

            'to start counting elapsed-time label
            elapsedTimeCounter = initialElapsedTimeCounter
            UpdateRecordingProgress(elapsedTimeCounter)
            elapsedTimeTarget = 86400

            'to remove test-boxes: scheduled target progress duration
            slashLabel.Visible = False
            progressHourLimitLabel.Visible = False
            progressMinuteLimitLabel.Visible = False
            progressSecondLimitLabel.Visible = False
            minuteLimitUnitLabel.Visible = False
            hourLimitUnitLabel.Visible = False
            secondLimitUnitLabel.Visible = False

            ' The control thread is woken only for a user click; a resumed capture only marks the
            ' tuner busy.
            SetTunerAction(TunerActions.TunerWork_CaptureStartRequested, userClicked)
            UpdateTunerStatusMsg("Recording...")
            manualRecordingTimer.Enabled = True
            UpdateComponentEnabled(stopManualRecordButton, True)
        Catch ex As Exception
            Log("Encountered an Exception to start manual recording.")
            manualRecordingTimer.Enabled = False
            UpdateComponentEnabled(startManualRecordButton, True)
            UpdateComponentEnabled(dvbtChannelScanButton, True)
            UpdateRecordingProgress(0)
            MsgBox("The ElvaRia Digital Video Recorder cannot start recording." & vbNewLine & vbNewLine & "Please restart ElvaRia Digital Video Recorder and try again.", _
                   MsgBoxStyle.Exclamation, _
                   "ElvaRia Digital Video Recorder")
        End Try
    End Sub

    ''' <summary>
    ''' Refuses to stop before 15 counted seconds and says so by dialog or status line. Otherwise it
    ''' disables the timer and the stop button, signals the capture stop, re-enables start and
    ''' raises EventUpdateLocalSpace.
    ''' </summary>
    Private Sub StopManualCapture(ByVal displayMsg As Boolean)
        Try
            If elapsedTimeCounter < 15 Then
                If displayMsg Then
                    MsgBox(String.Format("The mimimum recording length of the ElvaRia Digital Video Recorder is {0} seconds.", 15), MsgBoxStyle.Information, "ElvaRia Digital Video Recorder")
                Else
                    UpdateTunerStatusMsg(String.Format("The mimimum recording length is {0} seconds.", 15))
                End If
                Exit Sub
            End If

            Dim FailureReason As String = String.Empty
            Dim userMessage As String = String.Empty
            ' A stop is not held back by imminent schedules or low disk space, so none of the
            ' checks are asked for here.
            If Not ContinueToTune(False, False, False, FailureReason, userMessage) Then
                Log(FailureReason)
                If displayMsg Then
                    MsgBox(userMessage, MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
                Else
                    UpdateTunerStatusMsg(FailureReason)
                End If
                Exit Sub
            End If
            manualRecordingTimer.Enabled = False
            UpdateComponentEnabled(stopManualRecordButton, False)
            LnLog("=================================================")
            Log("Stopped a manual recording on " & ActionQueue.Instance(TunerFriendlyID).TunerDisplayName)
            SetTunerAction(TunerActions.TunerWork_CaptureStopRequested, True)
            UpdateTunerStatusMsg("Stopped")
            Application.DoEvents() 'updates label on PreviewHost in UI thread
            UpdateComponentEnabled(startManualRecordButton, True)
            RaiseEvent EventUpdateLocalSpace(Me, EventArgs.Empty)
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every status text is shown as "  Status: " followed by the message.
    ''' </summary>
    Private Sub UpdateTunerStatusMsg(ByVal msg As String)
        UpdateComponentText(statusLabel, String.Format("  Status: {0}", msg))
    End Sub

#End Region

#Region "Tuner properties relative to current DVB-T graph"

    ''' <summary>
    ''' These ID getters need a DVBParam that is not Nothing. For a DVB-T input they read the
    ''' service and its network; otherwise they return 0. Callers check IsExternalInput first.
    ''' </summary>
    Public Function GetOriginalNetworkId() As UInt16
        Dim tmp As UShort = 0
        If DVBParam.SupportDVBT Then
            tmp = CType(Me.DVBParam, DvbService).DVBNetwork.OriginalNetworkID
        End If
        Return tmp
    End Function

    Public Function GetTransportStreamId() As UInt16
        Dim tmp As UShort = 0
        If DVBParam.SupportDVBT Then
            tmp = CType(Me.DVBParam, DvbService).DVBNetwork.TransportStreamID
        End If
        Return tmp
    End Function

    Public Function GetServiceId() As UInt16
        Dim tmp As UShort = 0
        If DVBParam.SupportDVBT Then
            tmp = CType(Me.DVBParam, DvbService).ServiceID
        End If
        Return tmp
    End Function

    Public Function GetAudioId() As UInt32
        Dim tmp As UInt32 = 0
        If DVBParam.SupportDVBT Then
            tmp = CType(Me.DVBParam, DvbService).AudioPID
        End If
        Return tmp
    End Function

    Public Function GetVideoId() As UInt32
        Dim tmp As UInt32 = 0
        If DVBParam.SupportDVBT Then
            tmp = CType(Me.DVBParam, DvbService).Video.PID
        End If
        Return tmp
    End Function

#End Region

    ''' <summary>
    ''' Draws the rescan warning straight onto the panel when the tuner is idle. The next Paint
    ''' erases it, which is why VisibleChanged draws it again.
    ''' </summary>
    Private Sub DrawRescanWarningMsg()
        If IsTunerIdle() Then
            Dim recF As New RectangleF(New PointF(30, 110), New SizeF(360, 80))
            Using g As Graphics = previewPanel.CreateGraphics
                DrawText(g, legacyTuningXmlFileMsg, recF)
            End Using
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Signature of OnTooltipContentUpdate; its first argument receives the tuner id.
    ''' </summary>
    Public Delegate Sub TooltipContentUpdateHandler(ByVal deviceControlIndex As Integer, ByVal content As String)

End Class
