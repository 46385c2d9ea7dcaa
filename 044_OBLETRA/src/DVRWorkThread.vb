' Runs one tuner's DVR job (a DVB-T scan, a preview or a recording) by launching a separate
' recorder process and driving it over two named pipes. Start queues TunerStart, which opens the
' log, resolves the DVB service and either queues a Start event at once or arms start and stop
' timers, then polls until a stop is requested. Start and Stop events pass through
' OnHandlingRecordEvent and run asynchronously as OnStart and OnStop. Their results arrive in
' OnHandlingDVRScheduleEventComplete, which retries a failed start and raises ItemAdded when the
' job ends. Commands go out on the command pipe, and replies come back through
' OnReceivePipeMessage, which moves the tuner work state under a reader-writer lock and signals
' the shared ManualResetEvent that OnStart and SendSynchronousMessage block on. Dispose stops the
' timers, kills the recorder, stops the reply pipe and closes the log, in that order.
#Region "Imports"
Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Collections.Generic
Imports OBLETRA.Utility.XmlDVREvent
Imports OBLETRA.Constants
Imports OBLETRA.Utility
Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities
Imports CaptureAndConvert.Graphs
Imports System.Threading
Imports AppModule.InterProcessComm
Imports ElvaRia.Components.DVRUtility

#End Region

''' <summary>
''' One instance serves one queued item for one tuner, keyed everywhere by Info.TunerFriendlyID.
''' Cleanup runs only through Dispose(True); repeated calls are absorbed by disposedValue.
''' </summary>
Public Class DVRWorkThread
    Implements IDisposable

#Region "EventHandler"
    ''' <summary>
    ''' Raised only through OnItemAdded, with a RemovedItem as the sender and EventArgs.Empty as the
    ''' arguments. It fires when a Stop event completes, and when a start has failed twice.
    ''' </summary>
    Public Event ItemAdded As EventHandler
    Public Shared Event EventDelayScheculedRecordingStartTime(ByVal tunerFriendlyID As Byte, ByVal delayedTS As TimeSpan)
    ''' <summary>
    ''' Shared, so one handler receives this from every tuner's worker. OnReceivePipeMessage raises
    ''' it when the recorder reports low disk space.
    ''' </summary>
    Public Shared Event LowHDSpace()
    ''' <summary>
    ''' Set at the end of Dispose(Boolean) so a second call skips the release steps; _disposeStarted
    ''' is the flag that in-flight callbacks check.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls
#End Region

#Region "Member Fields"
    ''' <summary>
    ''' Shared across all instances, so record-event dispatch is serialized for every tuner at once.
    ''' OnStart takes it again on its own thread to make its check-and-set of
    ''' _isStartRecordingMethodInvoked atomic.
    ''' </summary>
    Private Shared _recordEventSyncLockObj As New Object
    ''' <summary>
    ''' Shared, so only one kill-and-wait sequence runs at a time across all tuners.
    ''' </summary>
    Private Shared _syncRoot As New Object
    ''' <summary>
    ''' Shared across all tuners: at most one command and reply exchange is in flight process-wide,
    ''' and SendAsyncMessage's lock is always taken inside this one.
    ''' </summary>
    Private Shared _sendSyncMsgSyncObj As New Object
    Private Shared _sendAsyncMsgSyncObj As New Object

    ''' <summary>
    ''' Replaced wholesale by UpdateTunerAction when a newer scheduled item is adopted, and its
    ''' StartTime is rewritten when a failed start is retried.
    ''' </summary>
    Protected _info As XmlDVREvent.QItem
    Protected _started As Boolean = False
    ''' <summary>
    ''' Polled every 100 ms by TunerStart; setting it lets the worker thread leave its loop. It is
    ''' set by Stop, by a completed Stop event and by giving up after repeated start failures.
    ''' </summary>
    Protected _stopRequested As Boolean = False
    ''' <summary>
    ''' True once a Stop event has completed or a scan has started successfully.
    ''' </summary>
    Protected _success As Boolean = False
    ''' <summary>
    ''' Per-instance log file, also handed to the shared CV247Utility.Instance.LogFile and to the
    ''' process launcher.
    ''' </summary>
    Protected _writer As TextWriterTraceListener
    Protected _startTimeStr As String
    Protected _logSync As New Object
    Private _CaptureFileName As String
    Private _DTTService As ICVTunerInput
    ''' <summary>
    ''' Set to ".wtv" in TunerStart and recomputed by DetermineRecordFormat.
    ''' </summary>
    Protected _recordFileExt As String
    ''' <summary>
    ''' Listens for replies on "CVDVR_RecordingService_T&lt;tuner id&gt;". CreateTunerActionProcess
    ''' passes the same name to the recorder as its client pipe, so the two strings must stay in
    ''' step.
    ''' </summary>
    Protected _pipeManager As CVPipeManager

    ''' <summary>
    ''' Holds ProceedToRecord's verdict: True when the current time already falls inside the
    ''' scheduled window, so a Start is queued without waiting for the timer.
    ''' </summary>
    Protected _startRecordingImmediate As Boolean = True
    ''' <summary>
    ''' Read and written through GetTunerWorkState and SetTunerWorkState under TunerStateRWLock. The
    ''' public TunerWorkState property bypasses that lock.
    ''' </summary>
    Private _TunerWorkState As TunerWorkStates = TunerWorkStates.None
    Protected TunerStateRWLock As New System.Threading.ReaderWriterLock
    ''' <summary>
    ''' Claimed by OnStart so a second Start does not launch another recorder. OnStop,
    ''' KillCaptureProcessAndWaitForResponse, the retry path and OnStart's exception handler clear
    ''' it.
    ''' </summary>
    Private _isStartRecordingMethodInvoked As Boolean = False
    ''' <summary>
    ''' Set by the completion callback when a Start returns True. OnStop sends a stop command only
    ''' while it is set, and clears it when it does.
    ''' </summary>
    Private _isValidRecordingStarted As Boolean = False
    ' the Process object which represent the capture process
    Private TunerActionProcess As Process = Nothing
    'the process id of the tuner subprocess
    Private _captureProcessID As Integer = -1
    ''' <summary>
    ''' Created lazily by OnStart or SendSynchronousMessage and signalled by OnReceivePipeMessage
    ''' and Dispose. After each wait it is closed and set to Nothing, so late replies find nothing
    ''' to Set; ChangeTunerAction passes the field ByRef so the callee can clear it.
    ''' </summary>
    Private _waitForPipeMsgEvent As ManualResetEvent
    Private _disposeStarted As Boolean = False
    ''' <summary>
    ''' Counts failed Start events since the last Stop. At two, the job gives up: the tuner goes
    ''' Idle and ItemAdded is raised.
    ''' </summary>
    Private _numberOfStartRecordingFailuer As Integer = 0
    ''' <summary>
    ''' Guarded by _waitForResponseRWLock. It is True only while
    ''' KillCaptureProcessAndWaitForResponse is between its CLOSE_GRAPH_ENGINE command and its
    ''' cleanup.
    ''' </summary>
    Private _waitForTunerCaptureProcessRespose As Boolean = False
    Private _waitForResponseRWLock As New System.Threading.ReaderWriterLock
    ''' <summary>
    ''' Becomes True only when the recorder sends its IPC-created message. Until then
    ''' SendAsyncMessage refuses to connect.
    ''' </summary>
    Private _isIPCCreated As Boolean = False
    ''' <summary>
    ''' Timer wrapper that fires RecordingEvents.Start at Info.StartTimeValue; rewStop does the same
    ''' for Stop at Info.StopTimeValue.
    ''' </summary>
    Private rewStart As New ScheduleEventWrapper()
    Private rewStop As New ScheduleEventWrapper()
    Private startRecordingTicks As Long
    Private stopRecordingTicks As Long
    ''' <summary>
    ''' Set by UpdateTunerAction when an adopted item tunes differently. OnStart reads it to choose
    ''' between retargeting the running recorder and killing it.
    ''' </summary>
    Private _IsChannelChanged As Boolean = False
    ''' <summary>
    ''' Starts at the minimum-date sentinel string. A retry saves the original start time here, and
    ''' the next process launch passes it instead of the moved Info.StartTime and then resets it to
    ''' the sentinel.
    ''' </summary>
    Private _InitialRecordStartTime As String = CV247Utility.Instance().GetDateTimeMinValueIn24hrs()
#End Region

#Region "Properties"
    Protected Property CaptureFileName() As String
        Get
            Return _CaptureFileName
        End Get
        Set(ByVal value As String)
            _CaptureFileName = value
        End Set
    End Property


    Protected Property DTTService() As ICVTunerInput
        Get
            Return _DTTService
        End Get
        Set(ByVal value As ICVTunerInput)
            _DTTService = value
        End Set
    End Property


    ''' <summary>
    ''' Bypasses TunerStateRWLock; code inside the class uses GetTunerWorkState and
    ''' SetTunerWorkState instead.
    ''' </summary>
    Public Property TunerWorkState() As TunerWorkStates
        Get
            Return _TunerWorkState
        End Get
        Set(ByVal value As TunerWorkStates)
            _TunerWorkState = value
        End Set
    End Property


    Private Property IsChannelChanged() As Boolean
        Get
            Return _IsChannelChanged
        End Get
        Set(ByVal value As Boolean)
            _IsChannelChanged = value
        End Set
    End Property


    Private Property InitialRecordStartTime() As String
        Get
            Return _InitialRecordStartTime
        End Get
        Set(ByVal value As String)
            _InitialRecordStartTime = value
        End Set
    End Property


#End Region

    Public ReadOnly Property Info() As XmlDVREvent.QItem
        Get
            Return _info
        End Get
    End Property

    Public ReadOnly Property Started() As Boolean
        Get
            Return _started
        End Get
    End Property

    Public ReadOnly Property Success() As Boolean
        Get
            Return _success
        End Get
    End Property

    ''' <summary>
    ''' Builds and starts the reply pipe and attaches its handler before Start runs, so the listener
    ''' exists before any recorder process is launched and can report back.
    ''' </summary>
    Sub New(ByVal info As XmlDVREvent.QItem)
        _info = info
        ' For tuner 3 this listens on "CVDVR_RecordingService_T3", the same string
        ' CreateTunerActionProcess builds as clientPipeName.
        _pipeManager = New CVPipeManager("CVDVR_RecordingService_T" + info.TunerFriendlyID.ToString)
        _pipeManager.LogDirectory = CV247Utility.Instance().GetDVRServiceIPCLogDirectoryInfo
        _pipeManager.Initialize()
        AddHandler _pipeManager.IPCMsgReceivedEvent, AddressOf OnReceivePipeMessage

    End Sub

    ''' <summary>
    ''' Worker-thread body queued by Start. The thread stays here until _stopRequested is set, while
    ''' timers, queued work items and pipe callbacks do the real work on other threads.
    ''' ThreadAbortException is rethrown instead of being logged.
    ''' </summary>
    Protected Sub TunerStart()
        Try
            CreateLog()
            ' Default extension; DetermineRecordFormat is what can change it.
            _recordFileExt = ".wtv"

            ' Must run before dispatch, because StartPreview and StartScheduleTasks read
            ' DTTService.ChannelName in their validation.
            SetDVBService(Info)

            ' A failure while dispatching is only logged; the wait loop below still runs, so the
            ' thread lives on until Stop is called.
            Try
                'it is also possible that a recording is a manual scan
                If Info.Action = TunerActions.DVBT_SCAN Then
                    StartScanDVBT()
                ElseIf Info.Action = TunerActions.PREVIEW Then
                    StartPreview()
                ElseIf CV247Utility.Instance().IsSBEContentRecording(Info.Action) Then
                    StartScheduleTasks()
                End If
            Catch ex As System.Exception
                LogException(ex)
            End Try

            Do Until _stopRequested
                Thread.Sleep(100)
            Loop
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As System.Exception
            Log("Encountered an exception in ConvertStart!" + vbCrLf + ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' A scan has no time window, so no timers are armed; one Start event is queued straight away.
    ''' </summary>
    Protected Sub StartScanDVBT()
        Try
            LnLog("StartScanDVBT...")

            'Sanity check
            If Info.Action <> TunerActions.DVBT_SCAN Then
                Log("Detected invalid action parameter!")
                Exit Sub
            End If

            ' The boxed enum value is the work item's state, which OnHandlingRecordEvent casts
            ' back.
            ThreadFactory.QueueUserWorkItem(AddressOf OnHandlingRecordEvent, RecordingEvents.Start)

            LogLn("StartPreview DONE.")
        Catch ex As System.Exception
            LogException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Preview skips the timers but is rejected, like a schedule, when a DVB-T source has no
    ''' resolved channel name or a timer wrapper is missing.
    ''' </summary>
    Protected Sub StartPreview()
        Try
            LnLog("StartPreview...")

            If Info.Action = TunerActions.PREVIEW Then
                ' If a valid preview item fails these checks, GoTo jumps into the Else branch so
                ' both rejections share one log message and exit.
                If (Info.VideoSource = TunerInput.DVBT AndAlso DTTService.ChannelName.Trim().Equals(String.Empty)) _
                    OrElse IsNothing(rewStart) _
                    OrElse IsNothing(rewStop) Then
                    GoTo SANITY_CHECK
                End If
            Else
SANITY_CHECK:
                Log("Detected invalid action parameter!")
                Exit Sub
            End If

            ThreadFactory.QueueUserWorkItem(AddressOf OnHandlingRecordEvent, RecordingEvents.Start)

            LogLn("StartPreview DONE.")
        Catch ex As System.Exception
            LogException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Arms both timers, marks the tuner TaskScheduled and, when the window is already open, also
    ''' queues an immediate Start. It is called again by the retry path and by UpdateTunerAction.
    ''' Exceptions are logged and rethrown to the caller.
    ''' </summary>
    Protected Sub StartScheduleTasks()
        LnLog("StartScheduleTasks...")
        Try
            ' AndAlso binds tighter than OrElse, so this reads as (DVB-T source with a blank
            ' channel name) OrElse either timer missing, the same test as in StartPreview.
            If Info.VideoSource = TunerInput.DVBT AndAlso DTTService.ChannelName.Trim().Equals(String.Empty) _
                    OrElse IsNothing(rewStart) _
                    OrElse IsNothing(rewStop) Then
                Log("Detected invalid schedule parameter!")
                Exit Sub
            End If


            ' Each timer calls back OnHandlingRecordEvent with its own RecordingEvents value as
            ' the state.
            rewStart.AddScheduledJobToTimer(AddressOf OnHandlingRecordEvent, Info.StartTimeValue, RecordingEvents.Start)
            rewStart.StartTimer()
            rewStop.AddScheduledJobToTimer(AddressOf OnHandlingRecordEvent, Info.StopTimeValue, RecordingEvents.Stop)
            rewStop.StartTimer()

            SetTunerWorkState(TunerWorkStates.TaskScheduled)

            ' For example, with a 20:00–21:00 window and the time now 20:30, ProceedToRecord
            ' returns True and recording starts without waiting for the start timer.
            _startRecordingImmediate = ProceedToRecord()
            If _startRecordingImmediate Then
                ThreadFactory.QueueUserWorkItem(AddressOf OnHandlingRecordEvent, RecordingEvents.Start)
            End If

        Catch ex As Exception
            Log("Encountered an exception in StartScheduleTasks in DVRWorkThread" + vbCrLf + ex.ToString)

            Throw
        Finally
            LogLn("StartScheduleTasks done.")

        End Try
    End Sub

    ''' <summary>
    ''' Common entry for timer callbacks and queued work items. The shared lock covers only the
    ''' dispatch: OnStart and OnStop run through delegate BeginInvoke on pool threads, so the lock
    ''' is released before they finish. Their completion arrives in
    ''' OnHandlingDVRScheduleEventComplete with the event as AsyncState.
    ''' </summary>
    Private Sub OnHandlingRecordEvent(ByVal ret As Object)
        SyncLock _recordEventSyncLockObj
            Try
                Dim e As RecordingEvents = CType(ret, RecordingEvents)
                Dim CurDateTime As DateTime = Now

                'set the thread culture to the callers culture.
                Thread.CurrentThread.CurrentCulture = CV247Utility.Instance.CVCultureInfo.DotNetCultureInfo

                LnLog("[" & CV247Utility.Instance.ToLongTimeShortDateString(CurDateTime) & "] Record Event : " & e.ToString() & vbCrLf)

                Dim cb As New AsyncCallback(AddressOf OnHandlingDVRScheduleEventComplete)
                Select Case e
                    Case RecordingEvents.Start
                        Dim ar As IAsyncResult
                        Dim d As New CV247AsyncDelegate(AddressOf OnStart)
                        ' The second BeginInvoke argument becomes AsyncState; the completion
                        ' callback reads the event back from it.
                        ar = d.BeginInvoke(cb, RecordingEvents.Start)
                    Case RecordingEvents.Stop
                        Dim ar As IAsyncResult
                        Dim d As New CV247AsyncDelegate(AddressOf OnStop)

                        ar = d.BeginInvoke(cb, RecordingEvents.Stop)
                End Select

            Catch ex As Exception
                LnLog("Encountered an exception in OnHandlingRecordEvent" + vbCrLf + ex.ToString)

            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns True when a capture is running or has been handed to the recorder. With a recorder
    ''' already running, it first stops the current capture. On the same channel it then retargets
    ''' that recorder to the scheduled window and returns; after a channel change it kills the
    ''' recorder and falls through. The fall-through path launches a new recorder and blocks up to
    ''' ten minutes for its first status reply, then maps the resulting work state to the Boolean.
    ''' </summary>
    Private Function OnStart() As Boolean
        Try
            LnLog("OnStart...")

            'set the thread culture to the callers culture.
            Thread.CurrentThread.CurrentCulture = CV247Utility.Instance.CVCultureInfo.DotNetCultureInfo

            ' Marks the tuner so the stop and graph-disposed replies triggered below do not
            ' overwrite the state; OnReceivePipeMessage checks for this value.
            SetTunerWorkState(TunerWorkStates.StartRecordingRequestReceived)
            If Not IsNothing(TunerActionProcess) Then
                ' ChangeTunerAction blocks for up to 60 seconds waiting for the stop reply. The
                ' short sleep afterwards gives the recorder time before the next command.
                ChangeTunerAction(TunerActions.STOP_CURRENT_TUNER_CAPTURE)
                Thread.Sleep(200)

                If Not IsChannelChanged Then

                    ' Start and stop are passed as tick counts of Info.StartTimeValue and
                    ' Info.StopTimeValue.
                    ChangeTunerAction(TunerActions.SCHEDULED_RECORDING, Info.StartTimeValue.Ticks.ToString, Info.StopTimeValue.Ticks.ToString)

                    _isStartRecordingMethodInvoked = True

                    ' Returns True without waiting for the schedule-capture reply; the completion
                    ' callback then records it as a valid recording.
                    Return True
                Else
                    'If channel has changed, kill the existing process and start
                    'another capture process to start recording
                    KillCaptureProcessAndWaitForResponse()
                End If
            End If

            ' The check and the set happen under one lock, so when two Starts race, one claims the
            ' flag and the other returns False. The completion callback counts that False as a
            ' start failure.
            SyncLock _recordEventSyncLockObj
                If _isStartRecordingMethodInvoked Then
                    Log("OnStart is called already. return.")
                    Return False
                Else
                    _isStartRecordingMethodInvoked = True
                End If
            End SyncLock

            If _isValidRecordingStarted Then
                Log("A valid recording is started already, return.")
                Return True
            End If

            ' The process id is kept for SendAsyncMessage's liveness check and for a later forced
            ' kill.
            TunerActionProcess = CreateTunerActionProcess()
            _captureProcessID = TunerActionProcess.Id

            LnLog("Capture process is started. " & _
                  "Process id: " & _captureProcessID.ToString & ". " & _
                  "Wait for response...")
            ' OnReceivePipeMessage signals this event on the recorder's first started, stopped or
            ' failed report.
            If IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent = New ManualResetEvent(False)
            End If

            Log("SendSynchronousMessage : blocked.")
            ' Wait time for scan DVBT is about 10 minutes
            Dim isReturnWithinTime As Boolean = _waitForPipeMsgEvent.WaitOne(10 * 60 * 1000)
            ' Cleared right after the wait so replies arriving later are skipped by the IsNothing
            ' checks in OnReceivePipeMessage.
            _waitForPipeMsgEvent.Close()
            _waitForPipeMsgEvent = Nothing

            If Not isReturnWithinTime Then
                Log("Time out on waiting for sub capture process to response.")
                Return False
            End If

            LnLog("OnStart : Got response from capture process.")
            ' Dispose signals the event to release this wait, and this check turns that release
            ' into a False result.
            If _disposeStarted Then
                LnLog("OnStart : _disposeStarted is true, return.")
                Return False
            End If

            LnLog("TunerWorkState: " & GetTunerWorkState().ToString)
            Dim tunerState As TunerWorkStates = GetTunerWorkState()
            ' Only the four "started" states set by the recorder's done messages count as success.
            ' Idle after a failure report, CaptureStopped, or any other state gives False.
            Select Case tunerState
                Case TunerWorkStates.ManualRecording
                    Return True
                Case TunerWorkStates.Recording
                    Return True
                Case TunerWorkStates.PreviewStarted
                    Return True
                Case TunerWorkStates.ScanStarted
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            ' Resets the claim and the process reference so a later Start can launch a fresh
            ' recorder.
            Log("Encountered an exception in OnStart." + vbCrLf + ex.ToString())

            _isStartRecordingMethodInvoked = False
            SetTunerWorkState(TunerWorkStates.Idle)
            TunerActionProcess = Nothing
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Always returns True, so the completion callback treats every Stop as done, sets
    ''' _stopRequested and ends the worker loop. The stop command is sent only when a Start was both
    ''' claimed and confirmed valid, and both flags are cleared on the way.
    ''' </summary>
    Private Function OnStop() As Boolean
        ' Set the thread culture to the caller's culture
        Thread.CurrentThread.CurrentCulture = CV247Utility.Instance().CVCultureInfo.DotNetCultureInfo

        LnLog("OnStop...")
        ' Reset the counter
        _numberOfStartRecordingFailuer = 0

        ' Examine whether OnStart method is being invoked
        If Not _isStartRecordingMethodInvoked Then
            Log("OnStart is not called. return.")
            Return True
        Else
            _isStartRecordingMethodInvoked = False
        End If

        ' Examine whether it is valid to proceed the recording
        If Not _isValidRecordingStarted Then
            Log("A valid recording is not started.")
            Return True
        Else
            _isValidRecordingStarted = False
        End If

        ' This is asynchronous and we wait from a callback from the capture app on stop completion.
        ChangeTunerAction(TunerActions.STOP_CURRENT_TUNER_CAPTURE)

        LogLn("OnStop done.")
        Return True
    End Function

    ''' <summary>
    ''' Completion callback for both events. It fetches the Boolean result, handles up to two start
    ''' failures, with a rescheduled retry for scheduled items, marks successful starts, and in its
    ''' Finally ends the job after a Stop or after the second failure.
    ''' </summary>
    Private Sub OnHandlingDVRScheduleEventComplete(ByVal result As System.IAsyncResult)
        'set the thread culture to the callers culture.
        Thread.CurrentThread.CurrentCulture = CV247Utility.Instance.CVCultureInfo.DotNetCultureInfo

        Dim e As RecordingEvents
        Dim ret As Boolean
        Try
            e = CType(result.AsyncState, RecordingEvents)
            LnLog("OnHandlingRecordEventComplete: Event - [" & System.Enum.GetName(GetType(RecordingEvents), e) & "] " & vbCrLf)
        Catch ex As System.Exception
        End Try

        ' Returning here, before the Try, also skips the Finally, so no ItemAdded is raised once
        ' disposal has begun.
        If _disposeStarted Then
            LnLog("OnHandlingRecordEventComplete : _disposeStarted is true, return.")
            Return
        End If

        Try
            ' Delegate BeginInvoke produces a remoting AsyncResult, which is the only way to get
            ' the delegate back for EndInvoke. EndInvoke rethrows any exception from OnStart or
            ' OnStop into the Catch below.
            Dim ar As System.Runtime.Remoting.Messaging.AsyncResult = CType(result, System.Runtime.Remoting.Messaging.AsyncResult)
            Dim d As CV247AsyncDelegate = CType(ar.AsyncDelegate, CV247AsyncDelegate)

            ret = d.EndInvoke(result)

            If e = RecordingEvents.Start And ret = False Then
                ' Stopping the timers keeps the old start time from firing again while a retry, if
                ' any, re-arms them.
                _numberOfStartRecordingFailuer += 1
                StopScheduler()

                ' When the second failure is reached, the Finally block idles the tuner, requests
                ' stop and raises ItemAdded.
                If _numberOfStartRecordingFailuer >= 2 Then
                    Log("Number of attemps to start recording reaches " & _numberOfStartRecordingFailuer.ToString & ".")
                    Exit Sub
                End If

                ' Only scheduled capture items are retried. Other items that fail once just stay
                ' as they are until a later event.
                If Info.IsScheduleCaptureItem Then
                    'The grace time between the scheduled start time and the new start time
                    ' which is current time + 30 seconds.
                    Dim newStartTime As DateTime = Now.AddSeconds(30)
                    Log("New scheduled recording start time:".PadRight(40) & CV247Utility.Instance().ToLongTimeShortDateString(newStartTime) & ", " & newStartTime.Ticks)
                    Dim scheduledStopTime As DateTime = Info.StopTimeValue
                    Log("Scheduled recording stop time:".PadRight(40) & CV247Utility.Instance().ToLongTimeShortDateString(scheduledStopTime) & ", " & scheduledStopTime.Ticks)
                    ' Example: stop at 20:00:00 and now 19:59:40 give a new start of 20:00:10, a
                    ' 10-second gap that is within 30 seconds, so no retry. The extra increment
                    ' below pushes the count to at least 2, so the Finally block still ends the
                    ' job.
                    Dim timeDiff As New TimeSpan(Math.Abs(newStartTime.Ticks - scheduledStopTime.Ticks))
                    If timeDiff.TotalSeconds <= 30 Then
                        Log("Don't restart recording. Time difference between the new start time and scheduled stop time (" & _
                            CStr(timeDiff.TotalSeconds) & " seconds) is less than 1 minute." & vbCrLf & _
                            "[new start time       = " & CV247Utility.Instance().ToLongTimeString(newStartTime) & "]" & vbCrLf & _
                            "[scheduled stop time  = " & CV247Utility.Instance().ToLongTimeString(scheduledStopTime) & "]" & vbCrLf)
                        _numberOfStartRecordingFailuer += 1
                        Exit Sub
                    Else
                        ' Clears the claim so the retried OnStart can take it. The original start
                        ' time is kept for the recorder's command line, Info.StartTime is
                        ' rewritten to the new time, and StartScheduleTasks re-arms both timers
                        ' from it.
                        _isStartRecordingMethodInvoked = False
                        InitialRecordStartTime = Info.StartTime
                        Info.StartTime = CV247Utility.Instance().ToShortDateString(newStartTime) & " " & CV247Utility.Instance().ToLongTimeString(newStartTime)
                        StartScheduleTasks()
                        Exit Sub
                    End If
                End If

            End If

            If e = RecordingEvents.Start And ret <> False Then
                ' This flag lets a later OnStop send the stop command.
                _isValidRecordingStarted = True

                LnLog("OnHandlingRecordEventComplete: Succeeded." & vbCrLf)

                ' A successful scan ends this item's purpose, so the worker is retargeted to the
                ' tuner's next queued item through UpdateTunerAction instead of ending.
                If GetTunerWorkState() = TunerWorkStates.ScanStarted Then
                    _success = True
                    'Update the info with next scheduled item
                    Dim evQueue As EventQueue = CType(ServicesManager.Default.GetService(GetType(EventQueue)), EventQueue)
                    Dim workThreadList As DVRActionController = CType(ServicesManager.Default.GetService(GetType(DVRActionController)), DVRActionController)
                    Dim nextItem As QItem = evQueue.GetNextQueuedItem(Info.TunerFriendlyID, Nothing, workThreadList.WorkThreadList)
                    If IsNothing(nextItem) Then
                        Log("Could not find schedule item.")
                    Else
                        UpdateTunerAction(nextItem)
                    End If

                    Exit Sub
                End If


            ElseIf e = RecordingEvents.Stop Then
                Log("OnHandlingRecordEventComplete: Succeeded." & vbCrLf)
            End If

        Catch ex As Exception
            Log("Encountered an exception in OnHandlingRecordEventComplete." + vbCrLf + ex.ToString())

        Finally
            ' Runs even after the early exits inside the Try. A Stop always ends the worker loop
            ' and reports the item as finished but not removed.
            Log("TunerWorkState: " & GetTunerWorkState().ToString)
            If e = RecordingEvents.Stop Then
                _stopRequested = True
                _success = True
                OnItemAdded(New RemovedItem() With {.TunerFriendlyID = Info.TunerFriendlyID, .IsItemRemoved = False})
            End If

            ' Same ending after the second start failure, with the tuner state forced to Idle.
            If e = RecordingEvents.Start And ret = False AndAlso _
                _numberOfStartRecordingFailuer >= 2 Then
                SetTunerWorkState(TunerWorkStates.Idle)
                _stopRequested = True
                OnItemAdded(New RemovedItem() With {.TunerFriendlyID = Info.TunerFriendlyID, .IsItemRemoved = False})
            End If

        End Try
    End Sub


    ''Handles when a record event completes
    Public Sub OnReceivePipeMessage(ByVal msg As String)
        ' Messages are matched exactly; any text not listed below is only logged.
        If IsNothing(msg) Then Exit Sub
        LnLog("OnReceivePipeMessage : " & msg)

        Log("TunerWorkState(Before): " & GetTunerWorkState().ToString)

        ' Only opens the command path for SendAsyncMessage; it does not release any waiter.
        If msg.Equals("OBLETRA::IPCCreated") Then
            _isIPCCreated = True

        ElseIf msg.Equals("CVDVR::StartPreviewDone") Then
            SetTunerWorkState(TunerWorkStates.PreviewStarted)
            If Not IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent.Set()
            End If

        ElseIf msg.Equals("CVDVR::StartManualCaptureDone") Then
            SetTunerWorkState(TunerWorkStates.ManualRecording)
            If Not IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent.Set()
            End If

        ElseIf msg.Equals("CVDVR::StartScheduleCaptureInited") Then
            ' Changes state without signalling, so OnStart keeps waiting for the schedule-capture
            ' done message.
            SetTunerWorkState(TunerWorkStates.WaitingForDTTProgram)

        ElseIf msg.Equals("CVDVR::StartScheduleCaptureDone") Then
            SetTunerWorkState(TunerWorkStates.Recording)
            If Not IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent.Set()
            End If

        ElseIf msg.Equals("CVDVR::StopCaptureDone") Then
            ' While OnStart is switching actions, the stop reply must not replace
            ' StartRecordingRequestReceived.
            If GetTunerWorkState() <> TunerWorkStates.StartRecordingRequestReceived Then
                SetTunerWorkState(TunerWorkStates.CaptureStopped)
            End If
            If Not IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent.Set()
            End If

        ElseIf msg.Equals("CVDVR::GraphDisposed") Then
            If GetTunerWorkState() <> TunerWorkStates.StartRecordingRequestReceived Then
                SetTunerWorkState(TunerWorkStates.CaptureGraphDisposed)
            End If
            If Not IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent.Set()
            End If
            ' Clearing the reference makes the next OnStart launch a new recorder instead of
            ' reusing this one.
            TunerActionProcess = Nothing

        ElseIf msg.Equals("CVDVR::Failed") Then
            ' OnStart maps Idle to False, so this becomes a counted start failure.
            TunerActionProcess = Nothing
            SetTunerWorkState(TunerWorkStates.Idle)
            If Not IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent.Set()
            End If

        ElseIf msg.Equals("CVDVR::LowHDSpace") Then
            ' Marks the state, notifies listeners and stops the timers before releasing any
            ' waiter.
            SetTunerWorkState(TunerWorkStates.HDDiskSpaceLow)
            RaiseEvent LowHDSpace()
            StopScheduler()
            If Not IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent.Set()
            End If
            ' Queued, so this handler returns without waiting through the kill's command exchange,
            ' which can take up to 60 seconds.
            ThreadFactory.QueueUserWorkItem(AddressOf KillCaptureProcessAndWaitForResponse)

        ElseIf msg.Equals("CVDVR::StartScanDVBTDone") Then
            SetTunerWorkState(TunerWorkStates.ScanStarted)
            If Not IsNothing(_waitForPipeMsgEvent) Then
                _waitForPipeMsgEvent.Set()
            End If
        End If

        Log("TunerWorkState(After): " & GetTunerWorkState().ToString)
        LogLn("OnReceivePipeMessage done.")
    End Sub

    ''' <summary>
    ''' Opens a new client connection to the recorder's command pipe on the local machine, writes
    ''' one message, logs the single reply read back and closes. It returns False without connecting
    ''' when no process id is recorded or the recorder has not announced its pipe, and on any
    ''' exception.
    ''' </summary>
    Private Function SendAsyncMessage(ByVal msg As String) As Boolean
        LnLog("SendAsyncMessage...")
        ' Check arguments
        If IsNothing(msg) Then Return False

        Log("Message: " & msg)
        SyncLock _sendAsyncMsgSyncObj
            Log("_captureProcessID: " & _captureProcessID.ToString)
            Log("_isIPCCreated: " & _isIPCCreated.ToString)
            If _captureProcessID = -1 Or Not _isIPCCreated Then
                Log("Capture process seems not running!")
                Return False
            End If

            ' Define a client pipe connection which is to send the msg
            Dim cpc As IInterProcessConnection = Nothing
            Try
                ' Instantiate the client pipe connection and connect to the server on given pipe
                cpc = New AppModule.NamedPipes.ClientPipeConnection("CVDVR_RecordingCMD_T" & _
                                                                    Info.TunerFriendlyID.ToString, ".")
                cpc.Connect()

                ' Send msg
                cpc.Write(msg)
                LogLn("Response from server: " & cpc.Read)
                cpc.Close()
                Return True

            Catch ex As Exception
                Log("Encountered an exception in SendAsyncMessage." + vbCrLf + ex.ToString())
                Return False

            Finally
                If Not IsNothing(cpc) Then
                    cpc.Dispose()
                End If
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends one command and blocks on mre for up to millisecondsTimeout. A timeout is only logged
    ''' and never reported to the caller. Because mre is ByRef, the caller's variable is Nothing
    ''' afterwards whenever the send succeeds.
    ''' </summary>
    Private Sub SendSynchronousMessage(ByVal msg As String, ByRef mre As ManualResetEvent, ByVal millisecondsTimeout As Integer)
        LnLog("SendSynchronousMessage...")
        Log("Time out value: " & millisecondsTimeout & " milliseconds...")
        ' Check arguments
        If IsNothing(msg) Then Return

        Log("Message: " & msg)
        SyncLock _sendSyncMsgSyncObj
            LnLog("Entering _sendSyncMsgSyncObj")
            ' The event is made before the command goes out: the recorder answers the command and
            ' then reports, and that report may come before SendAsyncMessage returns.
            Dim isNewEvent As Boolean = IsNothing(mre)
            If isNewEvent Then
                mre = New ManualResetEvent(False)
            End If
            ' This call takes _sendAsyncMsgSyncObj inside _sendSyncMsgSyncObj, which sets the
            ' order in which the two locks are taken.
            Dim ret As Boolean = SendAsyncMessage(msg)
            Log("SendAsyncMessage result: " & ret.ToString)
            If Not ret Then
                ' After a failed send, only an event created by this call is closed; an event the
                ' caller already held is left as it was.
                If isNewEvent Then
                    mre.Close()
                    mre = Nothing
                End If
                ' A recorder that has exited cannot answer, so the tuner is returned to Idle with
                ' no process.
                If IsTunerSubprocessHasExited() Then
                    SetTunerWorkState(TunerWorkStates.Idle)
                    TunerActionProcess = Nothing
                End If
                Exit Sub
            End If

            Try
                Log("SendSynchronousMessage : blocked.")
                ' Any exception from the wait is swallowed, and the Finally still closes the
                ' event.
                Dim IsStateChangedTimely As Boolean = mre.WaitOne(millisecondsTimeout, False)
                LnLog("SendSynchronousMessage:unblocked result: " & IsStateChangedTimely.ToString())

            Catch ex As Exception

            Finally
                If Not IsNothing(mre) Then
                    mre.Close()
                    mre = Nothing
                End If
            End Try
        End SyncLock

        LogLn("SendSynchronousMessage done.")

    End Sub

    ''' <summary>
    ''' Asks the recorder to stop and dispose its graph, waiting up to 60 seconds. It force-kills
    ''' the process unless the reply moved the state to CaptureGraphDisposed. In OnStart's
    ''' channel-change path the state is StartRecordingRequestReceived, which the disposed reply
    ''' leaves unchanged, so the kill branch runs; if that reply has already cleared
    ''' TunerActionProcess, only "not running" is logged.
    ''' </summary>
    Private Sub KillCaptureProcessAndWaitForResponse()
        Try
            LnLog("KillCaptureProcessAndWaitForResponse...")

            SyncLock _syncRoot
                LnLog("Gained synclock")
                If IsNothing(TunerActionProcess) Then
                    LnLog("TunerActionProcess is nothing. return.")
                    ' Exit Sub inside the SyncLock releases the lock, and the Finally still resets
                    ' the flags and the state.
                    Exit Sub
                End If

                ' Flag read by GetIsIPCInMiddle and cleared in the Finally, whichever way this
                ' method exits.
                SetIsIPCInMiddle(True)

                ChangeTunerAction(TunerActions.CLOSE_GRAPH_ENGINE)

                'following can occur if our service is stopped and SBE is still running
                If GetTunerWorkState() = TunerWorkStates.CaptureGraphDisposed Then
                    LnLog("Capture sub process should be killed.")
                Else
                    LnLog("Capture sub process is not killed. Kill it now...")

                    'Apparently, the capture process is not doing it job. So, must force it to be killed.
                    Try
                        Log("_captureProcessID: " & _captureProcessID.ToString)
                        Log("_isIPCCreated: " & _isIPCCreated.ToString)
                        If Not IsNothing(TunerActionProcess) AndAlso _captureProcessID > -1 Then
                            Log("Killing capture processes(" & _captureProcessID.ToString & ")...")
                            TunerActionProcess.Kill()
                            Log("Killed capture processes(" & _captureProcessID.ToString & ")...")
                        Else
                            Log("Process [" & _captureProcessID.ToString & "] is not running.")
                        End If
                    Catch ex As System.Exception
                        Log("Encountered an exception in killing processes(" & _captureProcessID.ToString & ")." + vbCrLf + ex.ToString())
                    End Try
                End If

                ' Cleared whether or not the kill worked, so a later Start always launches a new
                ' process.
                TunerActionProcess = Nothing
                _captureProcessID = -1
                Exit Sub
            End SyncLock

        Catch ex As System.Exception
            Log("Encountered an exception in KillCaptureProcessAndWaitForResponse" + vbCrLf + ex.ToString())
            Exit Sub

        Finally
            ' Any later Start must launch and validate a new recorder.
            _isStartRecordingMethodInvoked = False
            _isValidRecordingStarted = False
            ' Reports the graph as gone unless OnStart owns the state at this point.
            If GetTunerWorkState() <> TunerWorkStates.StartRecordingRequestReceived Then
                SetTunerWorkState(TunerWorkStates.CaptureGraphDisposed)
            End If

            SetIsIPCInMiddle(False)

            LogLn("KillCaptureProcessAndWaitForResponse done.")
        End Try
    End Sub

    ''' <summary>
    ''' If the reader lock cannot be had within 10 seconds, AcquireReaderLock throws and False is
    ''' returned.
    ''' </summary>
    Private Function GetIsIPCInMiddle() As Boolean
        Try
            _waitForResponseRWLock.AcquireReaderLock(10000)
            Return _waitForTunerCaptureProcessRespose

        Catch ex As Exception
            If Not IsNothing(_waitForResponseRWLock) AndAlso _waitForResponseRWLock.IsReaderLockHeld Then
                _waitForResponseRWLock.ReleaseReaderLock()
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' If the writer lock is not granted within 10 seconds, the exception is swallowed and the flag
    ''' keeps its old value.
    ''' </summary>
    Private Sub SetIsIPCInMiddle(ByVal newValue As Boolean)
        Try
            _waitForResponseRWLock.AcquireWriterLock(10000)
            _waitForTunerCaptureProcessRespose = newValue
        Catch ex As Exception

        Finally
            If Not IsNothing(_waitForResponseRWLock) AndAlso _waitForResponseRWLock.IsWriterLockHeld Then
                _waitForResponseRWLock.ReleaseWriterLock()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the current time already lies inside the recording window, at least 30
    ''' seconds before its end. Start later than stop is treated as a window that crosses midnight;
    ''' equal times always give False.
    ''' </summary>
    Private Function ProceedToRecord() As Boolean
        LnLog("ProceedToRecord...")
        Try

            Dim localStartRecordingTicks As DateTime = Info.StartTimeValue()
            Dim localStopRecordingTicks As DateTime = Info.StopTimeValue()
            Dim currentTime As DateTime = Now

            Log("Scheduled start time:".PadRight(40) & CV247Utility.Instance.ToLongTimeShortDateString(localStartRecordingTicks))
            Log("Scheduled stop time:".PadRight(40) & CV247Utility.Instance.ToLongTimeShortDateString(localStopRecordingTicks))
            Log("Current time:".PadRight(40) & CV247Utility.Instance.ToLongTimeShortDateString(currentTime))

            If localStartRecordingTicks.CompareTo(localStopRecordingTicks) > 0 Then
                Log("Crossing midnight!")

                'cross midnight
                If currentTime.CompareTo(localStopRecordingTicks) >= 0 And currentTime.CompareTo(localStartRecordingTicks) < 0 Then
                    LnLog("Don't start recording. Scheduled start time is not coming yet.")
                    Return False

                Else
                    Dim timeDiff As New TimeSpan(Math.Abs(currentTime.Ticks - localStopRecordingTicks.Ticks))
                    If timeDiff.TotalSeconds <= 30 Then
                        Log("Don't start recording. Current time is too close to the stop time: (" & CStr(timeDiff.TotalSeconds) & " seconds).")
                        Return False
                    Else
                        Log("Start recording immediately.")
                        Return True
                    End If
                End If

            ElseIf localStartRecordingTicks.CompareTo(localStopRecordingTicks) < 0 Then
                Log("Midnight point is not crossed!")

                ' Example: window 20:00–21:00. At 20:30 the stop is 1800 s away, so True; at
                ' 20:59:45 it is 15 s away, so False; at 19:00 the window has not opened, so
                ' False.
                If currentTime.CompareTo(localStartRecordingTicks) >= 0 And currentTime.CompareTo(localStopRecordingTicks) < 0 Then
                    Dim timeDiff As New TimeSpan(Math.Abs(localStopRecordingTicks.Ticks - currentTime.Ticks))
                    If timeDiff.TotalSeconds <= 30 Then
                        Log("Don't start recording. Current time is too close to stop time (" & _
                            CStr(timeDiff.TotalSeconds) & " seconds).")
                        Return False
                    Else
                        Log("Start recording immediately.")
                        Return True
                    End If
                Else
                    Log("Don't start recording. Scheduled start time is not coming yet.")
                    Return False
                End If

            ElseIf localStartRecordingTicks.CompareTo(localStopRecordingTicks) = 0 Then
                Log("Shall not happen !!!! Start time - " & Info.StartTime & _
                    " is euqal to stop time - " & Info.StopTime & _
                    ", Crossing midnight!")
                Return False

            End If

        Catch ex As System.Exception
            Log("Encountered an exception in ProceedToRecord." + vbCrLf + ex.ToString)
            Return False

        Finally
            LogLn("ProceedToRecord done.")

        End Try
    End Function

    ''' <summary>
    ''' Key on the values in the tuner action structure and creates a process.
    ''' </summary>
    Private Function CreateTunerActionProcess() As Process
        LnLog("CreateTunerActionProcess...")

        ' The tuner action is being handled by the local ElvaRiaDVRRecorder.exe running as another process
        CaptureFileName = SetCaptureFileName()
        Dim subProcessLogFileName As String = GetSubProcessLogFileName()
        Dim serverPipeName As String = "CVDVR_RecordingCMD_T" & Info.TunerFriendlyID.ToString
        Dim clientPipeName As String = "CVDVR_RecordingService_T" & Info.TunerFriendlyID.ToString
        ' Ten quoted arguments, in order: tuner id, tuner type, video source, action, start time,
        ' stop time, capture file, command pipe name, reply pipe name, log file. The start time is
        ' the saved original from a retry when one exists, otherwise Info.StartTime.
        Dim argument As String = String.Format(" ""{0}"" ""{1}"" ""{2}"" ""{3}"" ""{4}"" ""{5}"" ""{6}"" ""{7}"" ""{8}"" ""{9}""", Info.TunerFriendlyID, CV_TUNER.DVBT_TUNER, Info.VideoSource, Info.Action, If(Not InitialRecordStartTime.Equals(CV247Utility.Instance.GetDateTimeMinValueIn24hrs()), InitialRecordStartTime, Info.StartTime), Info.StopTime, CaptureFileName, serverPipeName, clientPipeName, subProcessLogFileName)

        ' Resetting after use means only the first launch after a retry receives the saved
        ' original start time.
        InitialRecordStartTime = CV247Utility.Instance.GetDateTimeMinValueIn24hrs()

        ' DVB-T sources get eight more quoted arguments: frequency, ONID, TSID, SID and four fixed
        ' literal values.
        If Info.VideoSource = TunerInput.DVBT Then
            argument = argument & String.Format(" ""{0}"" ""{1}"" ""{2}"" ""{3}"" ""{4}"" ""{5}"" ""{6}"" ""{7}""", Info.Frequency, Info.ONID, Info.TSID, Info.SID, "False", "False", "True", 0)
        End If

        Log("Capture process arguments: " & argument)

        Dim npUtil As New NativeMethods()
        npUtil.Logger = _writer
        ' The recorder is launched from the service directory, with that directory as the third
        ' argument, and the resulting Process is returned to OnStart.
        Return npUtil.Launch(Path.Combine(CV247Utility.Instance.GetDVRServiceDirectoryInfo.FullName, "ElvaRiaDVRRecorder.exe") & argument, "ElvaRiaLibrary", CV247Utility.Instance.GetDVRServiceDirectoryInfo.FullName, False)

    End Function

    ''' <summary>
    ''' Creates the capture root and the per-tuner "T&lt;id&gt;" folder when missing, then returns a
    ''' new path named T&lt;id&gt;_&lt;timestamp to the second&gt; with the WTV extension constant.
    ''' ChangeTunerAction calls it for each start command without storing the result in
    ''' CaptureFileName.
    ''' </summary>
    Private Function SetCaptureFileName() As String
        LnLog("SetCaptureFileName...")
        Dim rootCaptureDir As New DirectoryInfo(DirectShowUtils.Instance().GetFullPathToDefaultCaptureFolder(ApplicationSource.DVR))
        If Not rootCaptureDir.Exists Then
            rootCaptureDir.Create()
        End If

        Dim tunerCaptureDir As DirectoryInfo = DirectShowUtils.Instance().GetTunerCaptureDiretory(_info.TunerFriendlyID)
        If Not tunerCaptureDir.Exists Then
            rootCaptureDir.CreateSubdirectory("T" & _info.TunerFriendlyID.ToString)
        End If

        Log("Capture folder: " & tunerCaptureDir.FullName)

        Return Path.Combine(tunerCaptureDir.FullName, "T" & _info.TunerFriendlyID.ToString & "_" & Now.ToString("yyyy.MM.dd-HH.mm.ss") & CaptureAndConvert.Constants.FILE_EXTENSION_WTV)
    End Function

    ''' <summary>
    ''' Overridable, and it depends on CaptureFileName already being set.
    ''' </summary>
    Protected Overridable Function GetSubProcessLogFileName() As String
        Return Path.Combine(CV247Utility.Instance.GetDVRServiceLogDirectoryInfo.FullName, _
                            Path.GetFileNameWithoutExtension(CaptureFileName) & "_action.log")

    End Function

    Protected Sub CreateLog()
        _startTimeStr = DateTime.Now.ToString("yyyy.MM.dd-HH.mm.ss")
        ' Example: tuner 2 logs to T2_<start stamp>_action.txt in the service log folder.
        _writer = CV247Utility.CreateLogFileAndAddToTraceListener( _
                        Path.Combine(CV247Utility.Instance.GetDVRServiceLogDirectoryInfo.FullName, _
                        "T" + Info.TunerFriendlyID.ToString() & "_" & _startTimeStr & "_action.txt"))

        ' Also routes the shared utility's logging to this tuner's file.
        CV247Utility.Instance.LogFile = _writer
    End Sub

    Protected Sub CloseLog()
        ' Dispose calls this last, so the earlier disposal steps can still write to the file.
        CV247Utility.CloseLogFileAndRemoveFromTraceListener(_writer)
        _writer = Nothing
    End Sub

    Public Sub Start()
        ' Started becomes True once the work item is queued, possibly before TunerStart has begun
        ' running.
        ThreadFactory.QueueUserWorkItem(AddressOf TunerStart)
        _started = True
    End Sub

    Public Sub [Stop]()
        ' Only ends TunerStart's wait loop. The timers, the recorder process and the pipe stay
        ' until Dispose.
        _stopRequested = True
    End Sub

    ''Used when a schedule item is removed.
    Public Sub RemoveScheduledJob()
        LnLog("RemoveScheduledJob...")
        ' Only the timers are stopped; a capture already running is left alone.
        StopScheduler()
        LogLn("RemoveScheduledJob DONE.")
    End Sub

    Private Sub StopScheduler()
        LnLog("StopScheduler...")

        ' Both timers stop; StartScheduleTasks can arm them again.
        rewStart.StopTimer()
        rewStop.StopTimer()

        LogLn("StopScheduler DONE.")
    End Sub

    Private Sub DisposeScheduleTimers()
        If Not IsNothing(rewStart) Then
            rewStart.Dispose()
        End If
        If Not IsNothing(rewStop) Then
            rewStop.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Chooses the capture format in three steps. The application-level registry value applies
    ''' first, or the culture default when that value is absent. A tuner-level value overrides it.
    ''' WTV then falls back to dvr-ms on the older Windows versions listed below. Each stored value
    ''' gets a leading dot and is compared in lowercase with the TS and WTV constants; any other
    ''' value means dvr-ms.
    ''' </summary>
    Private Sub DetermineRecordFormat()
        Log(vbCrLf & "DetermineRecordFormat...")

        Dim f As DTTRecordFormat
        Dim format As String = RegistryEditor.Instance().Read(CaptureAndConvert.Constants.REG_RECORD_FORMAT)
        If IsNothing(format) Then
            Log(String.Format("Could not find {0} in the application level registry!", CaptureAndConvert.Constants.REG_RECORD_FORMAT))

            'default value
            f = CV247Utility.Instance.CVCultureInfo.DefaultCaptureFormat
            _recordFileExt = CV247Utility.Instance.GetCaptureFileExtension(f)

        Else
            Log(String.Format("Found {0} flag in the application level registry: [{1}]", CaptureAndConvert.Constants.REG_RECORD_FORMAT, format))

            format = "." & format
            'set the default value
            If format.ToLower.Equals(CaptureAndConvert.Constants.FILE_EXTENSION_TS) Then
                f = DTTRecordFormat.TS
            ElseIf format.ToLower.Equals(CaptureAndConvert.Constants.FILE_EXTENSION_WTV) Then
                f = DTTRecordFormat.WTV
            Else
                f = DTTRecordFormat.dvrms
            End If

            _recordFileExt = CV247Utility.Instance.GetCaptureFileExtension(f)
        End If

        Log(String.Format("Application level flag: {0}. File ext: {1}", System.Enum.GetName(GetType(DTTRecordFormat), f), _recordFileExt))


        ' Example: application value "ts" and tuner value "wtv" end at WTV here, before the
        ' operating-system check.
        format = RegistryEditor.Instance.Read(Info.TunerFriendlyID, CaptureAndConvert.Constants.REG_RECORD_FORMAT)
        If IsNothing(format) Then
            Log(String.Format("Could not find {0} in the tuner level registry!", CaptureAndConvert.Constants.REG_RECORD_FORMAT))
        Else
            Log(String.Format("Found {0} flag in the tuner level registry: [{1}]", CaptureAndConvert.Constants.REG_RECORD_FORMAT, format))
            format = "." & format
            'set the default value
            If format.ToLower.Equals(CaptureAndConvert.Constants.FILE_EXTENSION_TS) Then
                f = DTTRecordFormat.TS
            ElseIf format.ToLower.Equals(CaptureAndConvert.Constants.FILE_EXTENSION_WTV) Then
                f = DTTRecordFormat.WTV
            Else
                f = DTTRecordFormat.dvrms
            End If

            _recordFileExt = CV247Utility.Instance.GetCaptureFileExtension(f)
        End If

        Log(String.Format("Tuner level flag: {0}. File ext: {1}", System.Enum.GetName(GetType(DTTRecordFormat), f), _recordFileExt))


        Dim dd As New OperatingSystemDetector()
        DirectCast(dd, DVRSystemDetector).ShowLogMsg = False
        dd.QueryForProperties()
        ' On the Windows versions tested here, a WTV choice is replaced by dvr-ms and the
        ' extension is recomputed.
        If (f = DTTRecordFormat.WTV) And (dd.IsWindowsXP Or dd.IsWindowsXPMCE Or dd.IsWindowsServer2003 Or dd.IsWindowsServer2003R2) Then
            f = DTTRecordFormat.dvrms
            _recordFileExt = CV247Utility.Instance.GetCaptureFileExtension(f)
            Log(String.Format("WTV format is supported on Windows 7/Windows Vista/Server 2008 R2 only! Default to dvr-ms format."))

        End If

        Log(String.Format("Final {0} value: {1}. File extension: {2}", CaptureAndConvert.Constants.REG_RECORD_FORMAT, System.Enum.GetName(GetType(DTTRecordFormat), f), _recordFileExt))

    End Sub

    ''' <summary>
    ''' A Nothing item is ignored. A stop stops the timers only while the tuner is recording, then
    ''' sends the stop command. A manual recording is forwarded with its times as tick strings. A
    ''' scheduled item replaces _info and re-arms the timers only when the current state allows it.
    ''' </summary>
    Public Sub UpdateTunerAction(ByVal m_event As XmlDVREvent.QItem)
        LnLog("UpdateTunerAction...")
        If IsNothing(m_event) Then
        ElseIf m_event.Action = TunerActions.STOP_CURRENT_TUNER_CAPTURE Then
            If GetTunerWorkState() = TunerWorkStates.Recording Then
                StopScheduler()
            End If
            ChangeTunerAction(TunerActions.STOP_CURRENT_TUNER_CAPTURE)

        ElseIf m_event.Action = TunerActions.MANUAL_RECORDING Then
            ChangeTunerAction(TunerActions.MANUAL_RECORDING, CV247Utility.Instance.ParseDate(m_event.StartTime, False).Ticks.ToString, CV247Utility.Instance.ParseDate(m_event.StopTime, False).Ticks.ToString)

        ElseIf m_event.Action = TunerActions.SCHEDULED_RECORDING Then
            Dim UpdateStartAndStopTime As Boolean = True

            'If no change None
            'Else m_event start/stop time goes into the reading write process
            Select Case GetTunerWorkState()
                ' In these states the item is adopted only if the event queue reports it as the
                ' tuner's most recent one.
                Case TunerWorkStates.None, TunerWorkStates.Idle, TunerWorkStates.PreviewStarted, TunerWorkStates.TaskScheduled, _
                     TunerWorkStates.ManualRecording, TunerWorkStates.ScanStarted, _
                     TunerWorkStates.CaptureGraphDisposed, TunerWorkStates.HDDiskSpaceLow

                    Dim evQueue As EventQueue = CType(ServicesManager.Default.GetService(GetType(EventQueue)), EventQueue)
                    If Not evQueue.IsScheduleItemMostRecent(m_event.TunerFriendlyID, m_event) Then
                        UpdateStartAndStopTime = False
                    End If

                    'Do NOT allow the DVBT item being overriden by the other action type
                Case TunerWorkStates.StartRecordingRequestReceived, TunerWorkStates.WaitingForDTTProgram, TunerWorkStates.Recording
                    ' An active or starting recording is never overridden. States listed in
                    ' neither case, such as CaptureStopped, keep the default True and adopt the
                    ' item without the queue check.
                    UpdateStartAndStopTime = False

            End Select

            If UpdateStartAndStopTime Then
                'detect channel change before _info is updated
                IsChannelChanged = Not _info.IsSameChannel(m_event)
                Log("IsChannelChanged: " & IsChannelChanged.ToString())
                Log("BEFORE _info: " & vbCrLf & _info.ToString)
                _info = m_event
                Log("AFTER _info: " & vbCrLf & _info.ToString)

                'Since m_event is from scan cache file which DOES NOT contian 
                'detailed DVBT service info, fill in the missing pieces within DTTService object
                If IsChannelChanged Then
                    ' Only a changed channel needs its DTTService looked up again for
                    ' StartScheduleTasks' validation.
                    SetDVBService(Info)
                End If

                StartScheduleTasks()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns an action into the recorder's command text: a command tag, the action name, and for
    ''' the two start commands the times and a new capture path. The default time strings serve only
    ''' the stop and close commands, which do not include them.
    ''' </summary>
    Private Sub ChangeTunerAction(ByVal newTunerAction As TunerActions, Optional ByVal startTime As String = "1/1/0001 12:00:00 AM", Optional ByVal stopTime As String = "1/1/0001 12:00:00 AM")
        Dim CmdNewAction As String = String.Empty

        'this notifies the command pipe of a new action switch
        Select Case newTunerAction

            Case TunerActions.MANUAL_RECORDING
                Dim CmdNewActionAL As New List(Of String)
                CmdNewActionAL.Add("CVDVR::StartManualCapture")
                CmdNewActionAL.Add([Enum].GetName(GetType(TunerActions), TunerActions.MANUAL_RECORDING))
                CmdNewActionAL.Add(startTime)
                CmdNewActionAL.Add(stopTime)
                ' Each start command carries a new timestamped file, so a retargeted recorder
                ' writes to a new file.
                CmdNewActionAL.Add(SetCaptureFileName())
                CmdNewAction = CV247Utility.Instance.GetIPCArgumentString(CmdNewActionAL)

            Case TunerActions.SCHEDULED_RECORDING
                Dim CmdNewActionAL As New List(Of String)

                CmdNewActionAL.Add("CVDVR::StartScheduleCapture")
                CmdNewActionAL.Add([Enum].GetName(GetType(TunerActions), TunerActions.SCHEDULED_RECORDING))
                CmdNewActionAL.Add(startTime)
                CmdNewActionAL.Add(stopTime)
                CmdNewActionAL.Add(SetCaptureFileName())

                CmdNewAction = CV247Utility.Instance.GetIPCArgumentString(CmdNewActionAL)

            Case TunerActions.STOP_CURRENT_TUNER_CAPTURE
                Dim CmdNewActionAL As New List(Of String)

                CmdNewActionAL.Add("CVDVR::StopCapture")
                CmdNewActionAL.Add([Enum].GetName(GetType(TunerActions), TunerActions.STOP_CURRENT_TUNER_CAPTURE))

                CmdNewAction = CV247Utility.Instance.GetIPCArgumentString(CmdNewActionAL)

            Case TunerActions.CLOSE_GRAPH_ENGINE
                Dim CmdNewActionAL As New List(Of String)

                CmdNewActionAL.Add("CVDVR::StopAndDisposeGraph")
                CmdNewActionAL.Add([Enum].GetName(GetType(TunerActions), TunerActions.CLOSE_GRAPH_ENGINE))

                CmdNewAction = CV247Utility.Instance.GetIPCArgumentString(CmdNewActionAL)

        End Select

        ' Every action waits up to 60 seconds for the recorder's reply. After a successful send,
        ' the shared event field is left as Nothing.
        SendSynchronousMessage(CmdNewAction, _waitForPipeMsgEvent, 60000)
    End Sub

    Protected Overridable Sub OnItemAdded(ByVal item As RemovedItem)
        RaiseEvent ItemAdded(item, EventArgs.Empty)
    End Sub

    Protected Sub SetDVBService(ByVal item As XmlDVREvent.QItem)
        ' Always looks up with the DVB-T input and the item's frequency, ONID, TSID and SID. The
        ' ChannelName of the result drives the validation in StartPreview and StartScheduleTasks.
        DTTService = CV247Utility.Instance.GetDVBServiceByTuningParam(ApplicationSource.DVR, TunerInput.DVBT, item.Frequency, item.ONID, item.TSID, item.SID, item.TunerFriendlyID, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' True both when no recorder was launched and when it has exited.
    ''' </summary>
    Public Function IsTunerSubprocessHasExited() As Boolean
        If Not IsNothing(TunerActionProcess) AndAlso Not TunerActionProcess.HasExited Then
            Return False
        End If
        Return True
    End Function

    Public Function GetTunerWorkState() As TunerWorkStates
        Try
            ' If the reader lock is not granted within 10 seconds, the exception is logged and
            ' Idle is returned instead of the real state.
            TunerStateRWLock.AcquireReaderLock(10000)
            Return TunerWorkState
        Catch ex As System.Exception
            LogException(ex)
            Return TunerWorkStates.Idle
        Finally
            If Not IsNothing(TunerStateRWLock) AndAlso TunerStateRWLock.IsReaderLockHeld Then
                TunerStateRWLock.ReleaseReaderLock()
            End If
        End Try
    End Function

    Private Sub SetTunerWorkState(ByVal newValue As TunerWorkStates)
        Try
            ' If the writer lock is not granted within 10 seconds, the exception is logged and the
            ' state keeps its old value.
            TunerStateRWLock.AcquireWriterLock(10000)
            TunerWorkState = newValue
        Catch ex As System.Exception
            LogException(ex)
        Finally
            If Not IsNothing(TunerStateRWLock) AndAlso TunerStateRWLock.IsWriterLockHeld Then
                TunerStateRWLock.ReleaseWriterLock()
            End If
        End Try
    End Sub

#Region "Logging"
    Protected Sub LogException(ByVal ex As Exception)
        ' Every logging helper writes twice: to this tuner's file, and to the shared recording log
        ' with a "[tuner id]" prefix.
        DVRActionLog.Instance().LogException(_writer, ex)
        DVRActionLog.Instance().LogException(DVRActionLog.Instance.RecordingLog, ex)
    End Sub

    Protected Sub Log(ByVal msg As String)
        DVRActionLog.Instance().Log(_writer, msg)
        DVRActionLog.Instance().Log(DVRActionLog.Instance.RecordingLog, "[" & Info.TunerFriendlyID.ToString() & "] " + msg)
    End Sub

    Protected Sub LnLog(ByVal msg As String)
        DVRActionLog.Instance().LnLog(_writer, msg)
        DVRActionLog.Instance().LnLog(DVRActionLog.Instance.RecordingLog, "[" & Info.TunerFriendlyID.ToString() & "] " + msg)

    End Sub

    Protected Sub LogLn(ByVal msg As String)
        DVRActionLog.Instance().LogLn(_writer, msg)
        DVRActionLog.Instance().LogLn(DVRActionLog.Instance.RecordingLog, "[" & Info.TunerFriendlyID.ToString() & "] " + msg)

    End Sub
#End Region

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Set first, so a Start waiting in OnStart and any completion callback still in flight
            ' return early instead of acting on a worker being torn down.
            _disposeStarted = True
            LnLog("DVRWorkThread : Disposing... T[" & Info.TunerFriendlyID.ToString() & "]")

            ' A repeated call only sets _disposeStarted and logs.
            If Not Me.disposedValue Then
                If disposing Then
                    Try
                        LnLog("Stopping scheduler timers...")
                        DisposeScheduleTimers()
                        LogLn("Scheduler timers is disposed.")
                    Catch ex As System.Exception
                        Log("Encountered an exception in stop all schedule timer tasks" + vbCrLf + ex.ToString)
                    End Try

                    'in case the dshow process already happen to exit
                    If Not IsNothing(_waitForPipeMsgEvent) Then
                        ' Releases an OnStart that is still waiting for the recorder's first
                        ' reply.
                        _waitForPipeMsgEvent.Set()
                    End If

                    If Not IsNothing(TunerActionProcess) Then
                        Log("Capture process is still running.")

                        'write message to please release this tuner device so that the tuner manager can dspose it from its list
                        KillCaptureProcessAndWaitForResponse()

                        'Give a little breathing room for the child process to exit gracefully.
                        System.Threading.Thread.Sleep(2000)
                    Else
                        Log("Capture process is not running.")
                    End If

                    ' Stopped only after the kill, because the kill's command exchange needs
                    ' replies delivered through this pipe.
                    If Not IsNothing(_pipeManager) Then
                        Log("Stop pipe manager...")
                        _pipeManager.Stop()
                        _pipeManager.Dispose()
                        _pipeManager = Nothing
                        Log("pipe manager is stopped.")
                    End If

                    TunerActionProcess = Nothing
                    _captureProcessID = -1

                    Log("Close and dispose log file...")
                    CloseLog()
                End If
            End If
            Me.disposedValue = True
        Catch ex As System.Exception
            LnLog("Encountered an exception in DVRWorkThread : Dispose." + vbCrLf + ex.ToString)
        End Try

    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) has already released everything, so no finalizer call is needed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
