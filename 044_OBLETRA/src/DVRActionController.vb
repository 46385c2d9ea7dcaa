' Dispatches queued DVR events to one DVRWorkThread per tuner, kept in a list slot indexed by
' tuner ID minus one. Queue and work-thread ItemAdded events go through OnQueueItemAdded, which
' records the tuner in NewItemQueue and signals the control thread. That thread drains the queue
' and hands each tuner to a pool work item running TryPeekQueue, which retires, replaces or
' updates the tuner's thread before it is started. A low-disk-space event pauses draining until a
' polling thread sees enough free space. Initialize must run before OnStart.
Imports System.Threading, ElvaRia.Components.DVRUtility, CaptureAndConvert, CaptureAndConvert.Utilities
Imports System.IO
Imports OBLETRA.Utility.XmlDVREvent

Public Class DVRActionController
    Inherits AbstractService
    Public Event ScheduleItemExpired(ByVal item As Utility.XmlDVREvent.QItem)

    ''' <summary>
    ''' One slot per tuner, at index tuner ID − 1; a slot holds Nothing while that tuner has no work
    ''' thread.
    ''' </summary>
    Protected _workThreads As List(Of DVRWorkThread)
    Protected _controlThread As System.Threading.Thread
    Protected _queue As EventQueue
    ''' <summary>
    ''' Auto-reset, so a Set that arrives between the control thread releasing its lock and starting
    ''' its wait stays signalled, and the wait returns at once instead of losing the wakeup.
    ''' </summary>
    Protected _queueEvent As New System.Threading.AutoResetEvent(False)
    ''' <summary>
    ''' Shared across instances; guards NewItemQueue, LowHDSpace and the control-thread abort.
    ''' </summary>
    Private Shared _syncLockObj As New Object
    ''' <summary>
    ''' Serializes OnHandleNewItem work items, so only one TryPeekQueue runs at a time.
    ''' </summary>
    Private ReadOnly _newItemLockObj As New Object
    Protected Property LowHDSpace As Boolean = False
    Protected Property NewItemQueue As New Queue(Of NewItemParam)

    ''' <summary>
    ''' Per-notification record: the tuner to re-examine, and whether an item was removed from its
    ''' schedule.
    ''' </summary>
    Public Class NewItemParam
        Public TunerFriendlyID As Integer = 0
        Public ItemRemoved As Boolean = False
    End Class

    Protected Property LogFileSizeCheckTimer As Threading.Timer

    Public ReadOnly Property WorkThreadList As List(Of DVRWorkThread)
        Get
            Return _workThreads
        End Get
    End Property

    Public Overrides Sub Initialize()
        LnLog("Controller::Initialize...")

        ' Fills the list with MaxProcesses empty slots so that tuners 1 to MaxProcesses can be
        ' indexed directly; with the default of 4, tuner 3 uses slot 2 and a tuner ID above 4 is
        ' out of range.
        _workThreads = New List(Of DVRWorkThread)(CV247Settings.Settings.MaxProcesses)
        For i As Integer = 0 To CV247Settings.Settings.MaxProcesses - 1
            _workThreads.Add(Nothing)
        Next

        ' A background thread, so it won't keep the process alive; it is created here and started
        ' in OnStart.
        _controlThread = CaptureAndConvert.Utilities.ThreadFactory.CreateThread(AddressOf ControlThreadStart)
        _controlThread.Name = "DVRActionController main thread"
        _controlThread.IsBackground = True

        _queue = CType(ServicesManager.Default.GetService(GetType(EventQueue)), EventQueue)

        ' Hook an event to the queue object
        AddHandler _queue.ItemAdded, New System.EventHandler(AddressOf OnQueueItemAdded)
        AddHandler DVRWorkThread.LowHDSpace, New DVRWorkThread.LowHDSpaceEventHandler(AddressOf OnLowHDSpace)
        ' First log-size check one minute after start, then every 24 hours.
        Me.LogFileSizeCheckTimer = New System.Threading.Timer(New TimerCallback(AddressOf Me.OnCheckLogFileSize), Nothing, 60000, 86400000)

        LogLn("Controller::Initialize DONE.")
    End Sub

    Public Overrides Sub OnStart(Optional ByVal args() As String = Nothing)
        LnLog("Controller::OnStart...")
        ' Starts the thread only while it is still unstarted, so a second OnStart does nothing.
        If _controlThread.ThreadState And System.Threading.ThreadState.Unstarted Then
            _controlThread.Start()
            LnLog("Control thread is started.")
        End If
        LogLn("Controller::OnStart DONE.")
    End Sub

    Protected Sub OnCheckLogFileSize()
        LnLog("OnCheckLogFileSize...")
        ' enveloped checks that the log is not larger than 
        ' user configured max log file size in settings
        If Utility.CV247Utility.Instance.IsLogFileSizeTooBig(DVRActionLog.Instance.RecordingLog.Name) Then
            ' Rotates the log by closing and recreating it once it exceeds the configured size.
            DVRActionLog.Instance.CloseLog()
            DVRActionLog.Instance.CreateLog()
        End If
        Utility.CV247Utility.Instance.DetectAndRemoveLogFiles_DVR()
        LogLn("OnCheckLogFileSize DONE.")
    End Sub
    Public Overrides Sub OnEnd()
        LnLog("Controller::OnEnd...")

        ' Waits for the lock so the abort cannot land while the control thread is inside its
        ' dispatch block.
        SyncLock _syncLockObj
            _controlThread.Abort()
        End SyncLock
        If Not IsNothing(_workThreads) Then
            For Each t As DVRWorkThread In _workThreads
                If Not IsNothing(t) Then
                    t.Dispose()
                End If
            Next
        End If

        Dim evt As System.Threading.ManualResetEvent = New ManualResetEvent(False)
        Me.LogFileSizeCheckTimer.Dispose(evt)

        LogLn("Controller::OnEnd DONE.")
    End Sub

    Protected Sub OnLowHDSpace()
        LnLog("OnLowHDSpace...")
        SyncLock _syncLockObj
            ' While set, the control thread stops draining NewItemQueue, so notifications
            ' accumulate until OnCheckHDSpace clears the flag.
            LowHDSpace = True
        End SyncLock
        ' Polling runs on a pool thread so the raising work thread is not blocked; each low-space
        ' event starts another poller, and all of them exit once the flag clears.
        ThreadFactory.QueueUserWorkItem(AddressOf OnCheckHDSpace)
    End Sub

    Protected Overridable Sub OnQueueItemAdded(ByVal sender As System.Object, ByVal e As System.EventArgs)
        LnLog("OnQueueItemAdded...")
        Dim param As NewItemParam
        SyncLock _syncLockObj
            Log("OnQueueItemAdded gained lock")
            Thread.CurrentThread.CurrentCulture = OBLETRA.Utility.CV247Utility.Instance.CVCultureInfo.DotNetCultureInfo
            param = New NewItemParam
            ' The sender must be a RemovedItem, both for queue events and for work-thread events
            ' wired in CreateWorkThreadObj; any other sender makes the cast throw.
            param.TunerFriendlyID = CType(sender, RemovedItem).TunerFriendlyID
            param.ItemRemoved = CType(sender, RemovedItem).IsItemRemoved
            NewItemQueue.Enqueue(param)

            ' Signalled inside the lock after enqueueing, so the control thread finds this
            ' notification when it wakes.
            _queueEvent.Set()
            Log("Event is fired on " & param.TunerFriendlyID.ToString)
        End SyncLock
    End Sub

    Protected Overridable Sub ControlThreadStart()
        Thread.CurrentThread.CurrentCulture = OBLETRA.Utility.CV247Utility.Instance.CVCultureInfo.DotNetCultureInfo
        Try
            LnLog("ControlThreadStart...")
            While (True)

                Dim waiters As New List(Of System.Threading.WaitHandle)

                SyncLock _syncLockObj
                    LnLog("ControlThreadStart: Gained lock")
                    waiters.Add(_queueEvent)

                    If Not LowHDSpace Then

                        Log("NewItemQueue size: " & NewItemQueue.Count.ToString)

                        ' Drains every pending notification under the shared lock, so
                        ' OnQueueItemAdded callers block until the drain finishes.
                        While NewItemQueue.Count > 0
                            Dim param As NewItemParam = NewItemQueue.Dequeue
                            Log("Dequeued item: " & param.TunerFriendlyID.ToString)
                            ' A removal is handled synchronously here, before the tuner's queue is
                            ' re-read on a pool thread.
                            If param.ItemRemoved Then
                                OnHandleItemDeleted(param)
                            End If
                            ThreadFactory.QueueUserWorkItem(Function() OnHandleNewItem(param))
                            If NewItemQueue.Count > 0 Then Thread.Sleep(100)
                        End While
                    Else
                        Log("Low HD space, skip TryPeekQueue")
                    End If
                End SyncLock

                ' Waiting for the new event to loop again
                LnLog("Blocked...")
                ' Waits outside the lock so that OnQueueItemAdded can enqueue meanwhile.
                WaitHandle.WaitAny(waiters.ToArray())
                LnLog("Controller signalled.")

            End While
        Catch ex1 As ThreadAbortException
            ' Don't do anything, just exit the loop
        Catch ex As Exception
            ' Any other exception is logged and ends the control thread; nothing restarts it.
            LnLog("Encountered an exception in DVRActionController : ControlThreadStart" & vbCrLf & ex.ToString)
        End Try
    End Sub

    Protected Sub OnHandleItemDeleted(ByVal param As NewItemParam)
        Dim t = param.TunerFriendlyID
        ' If the slot's thread is still working on an item the queue no longer contains, that item
        ' was deleted and its scheduled job is removed.
        Dim _thread = _workThreads(t - 1)
        If Not IsNothing(_thread) AndAlso Not _queue.Contains(_thread.Info) Then
            Log("Found a deleted scheduled item: " & vbCrLf & _thread.Info.ToString)
            _thread.RemoveScheduledJob()
        End If
    End Sub

    Protected Function OnHandleNewItem(ByVal param As NewItemParam) As Boolean
        Try
            SyncLock _newItemLockObj
                Dim _tunerFriendlyID As Integer = param.TunerFriendlyID
                ' TryPeekQueue may dispose the slot's thread and put a new one there, so the slot
                ' is read again afterwards.
                TryPeekQueue(_tunerFriendlyID)

                Dim workThread As DVRWorkThread = _workThreads(_tunerFriendlyID - 1)
                If Not workThread Is Nothing Then
                    ' A thread that TryPeekQueue kept and updated is already started; a newly
                    ' created one is started here.
                    If Not workThread.Started Then
                        workThread.Start()
                    End If
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            LogException(ex)
            ' Failures are logged and reported as False to the pool work item.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks at the Queue for the next item of the given tuner and hands it to the tuner's
    ''' DVRWorkThread, disposing the thread or creating a new one where needed.
    ''' 
    ''' At various times on the timeline, the queue might be empty, this will be ignored.
    ''' </summary>
    ''' <param name="tunerFriendlyID">The selected tuner thread which is interrogated at its state</param>
    Protected Sub TryPeekQueue(ByVal tunerFriendlyID As Integer)
        LnLog(String.Format("TryPeekQueue[{0}]...", tunerFriendlyID.ToString()))
        '
        ' Figure out here which one we pick from the queue
        '
        Dim workThread As DVRWorkThread = _workThreads(tunerFriendlyID - 1)

        Dim nextItem As OBLETRA.Utility.XmlDVREvent.QItem = Nothing
        If Not IsNothing(workThread) Then

            Dim reprocess As Boolean = True
            Dim _sigDetails As String = "T" & workThread.Info.TunerFriendlyID.ToString & ":" & workThread.Info.ONID.ToString & ":" & workThread.Info.TSID.ToString & ":" & workThread.Info.SID.ToString & "_" & workThread.Info.StartTime
            While reprocess
                ' Before the next item is picked, the current item is marked finished with the
                ' thread's success when the thread has stopped or is processing, or when it
                ' errored while its item is still pending.
                If workThread.GetTunerWorkState() = TunerWorkStates.STATE_STOPPED OrElse
                    workThread.GetTunerWorkState() = TunerWorkStates.STATE_PROCESSING OrElse
                    (workThread.GetTunerWorkState() = TunerWorkStates.STATE_ERROR AndAlso workThread.Info.Status = ConversionStatus.Pending) Then
                    _queue.MarkItemFinished(workThread.Info, workThread.Success)
                End If

                ' Grab the next item. If there's nothing there, bail.
                nextItem = _queue.GetNextQueuedItem(tunerFriendlyID, nextItem, _workThreads)
                ' If no item is queued for this tuner, the method returns without creating or
                ' changing a thread.
                If IsNothing(nextItem) Then Return
                reprocess = False
                Log("nextItem.Action: " & nextItem.Action.ToString)
                Log("_thread.TunerWorkState: " & workThread.GetTunerWorkState.ToString)
                Log("_thread.Info:" & workThread.Info.ToString)
                ' Delete, Restart and Remove always retire the current thread; Wake retires it
                ' only once its thread has ended.
                Select Case nextItem.Action
                    Case TunerActions.Delete, TunerActions.Restart, TunerActions.Remove
                        reprocess = True
                    Case TunerActions.Wake
                        ' If the thread has ended, dispose it
                        If workThread.GetTunerWorkState() = TunerWorkStates.STATE_THREAD_ENDED Then
                            reprocess = True
                        End If
                End Select

                If workThread.GetTunerWorkState() = TunerWorkStates.STATE_ERROR Then
                    Log("WorkThread in error state, dispose it...")
                    reprocess = True
                End If
                ' A tuner subprocess that exited before the thread reached the finished state also
                ' retires the thread.
                If workThread.IsTunerSubprocessHasExited AndAlso workThread.GetTunerWorkState <> TunerWorkStates.STATE_FINISHED Then
                    Log("WorkThread's tuner sub process has exited, dispose it...")
                    reprocess = True
                End If
                ' Retiring disposes the thread and empties the slot, which lets
                ' CreateWorkThreadObj below build a new thread for nextItem.
                If reprocess Then
                    Log("disposing old item...")
                    workThread.Dispose()
                    Dim t = tunerFriendlyID
                    _workThreads(t - 1) = Nothing
                    reprocess = False
                Else
                    ' Otherwise the running thread keeps the slot and takes the new item's action;
                    ' because the slot is not empty, CreateWorkThreadObj below creates nothing.
                    _workThreads(tunerFriendlyID - 1).UpdateTunerAction(nextItem)
                    reprocess = (nextItem.Action = TunerActions.Delete)
                End If
            End While
        Else
            ' No work thread yet, grab the next item from the QUEUE
            nextItem = _queue.GetNextQueuedItem(tunerFriendlyID, Nothing, _workThreads)
            If IsNothing(nextItem) Then Return
        End If
        ' A Restart item leaves the slot empty. For example, a Wake item for a thread in
        ' STATE_THREAD_ENDED disposes the old thread, and CreateWorkThreadObj then fills the slot
        ' with a new DVRWorkThread that OnHandleNewItem starts.
        If nextItem.Action <> TunerActions.Restart Then
            CreateWorkThreadObj(tunerFriendlyID, nextItem)
        End If
        LogLn(String.Format("TryPeekQueue[{0}] DONE.", tunerFriendlyID.ToString()))
    End Sub

    Protected Sub DisposeThread(ByVal _thread As DVRWorkThread)
        _thread.Dispose()
    End Sub

    Protected Overridable Sub CreateWorkThreadObj(ByVal tunerFriendlyID As Integer, ByVal item As QItem)
        If IsNothing(item) Then
            Log("XmlDVREvent.QItem is null! Return")
            Return
        End If
        ' Creates a thread only for an empty slot, and only when the item belongs to this tuner;
        ' otherwise the call does nothing.
        If IsNothing(_workThreads(tunerFriendlyID - 1)) Then
            Dim ev As QItem = item
            If Not IsNothing(ev) Then
                If ev.TunerFriendlyID = tunerFriendlyID Then
                    _workThreads(tunerFriendlyID - 1) = New DVRWorkThread(ev)

                    ' The new thread's ItemAdded feeds back into OnQueueItemAdded, so a work
                    ' thread can trigger a fresh TryPeekQueue for its tuner.
                    AddHandler _workThreads(tunerFriendlyID - 1).ItemAdded, New System.EventHandler(AddressOf OnQueueItemAdded)
                    LnLog("A new DVRWorkThread obj is created and assigned on T" & ev.TunerFriendlyID.ToString & vbCrLf & ev.ToString)
                End If
            End If
        End If
    End Sub

    Protected Function GetNumberOfEnabledTuners() As Integer
        ' Counts tuners from their T*_action.xml files in the watch directory, keeping only files
        ' that read as valid and whose tuner is not disabled.
        Dim actionFiles As FileInfo() = Utility.CV247Utility.Instance.GetCVDVRFileWatchDirectory().GetFiles("T*_action.xml")
        Dim tunerList As New List(Of XmlDVRTunerAction)(actionFiles.Count())

        For Each f As FileInfo In actionFiles
            ' The tuner number is the single character after the T, so T3_action.xml gives 3; only
            ' one digit is read, and a non-digit there makes CByte throw.
            Dim actionFile As FileInfo = Utility.CV247Utility.Instance.GetWatchXMLQueueDVRAction(Utility.CV247Utility.Instance.GetCVDVRFileWatchDirectory().FullName, CByte(f.Name.Substring(1, 1)))
            Dim action As XmlDVRTunerAction = Utility.CV247Utility.Instance.ReadXmlDVRTunerAction(actionFile)
            If action.IsValidFile Then
                tunerList.Add(action)
            End If
        Next

        Return FilterDevices(New List(Of XmlDVRTunerAction)(tunerList)).Count
    End Function

    Private Function FilterDevices(ByVal devices As IList(Of XmlDVRTunerAction)) As IList(Of XmlDVRTunerAction)
        Dim filteredList As IList(Of XmlDVRTunerAction) = GetEnabledDevices(devices)
        Return filteredList
    End Function

    Private Function GetEnabledDevices(ByVal devices As IList(Of XmlDVRTunerAction)) As IList(Of XmlDVRTunerAction)
        ' DisabledTuners is a semicolon-separated list of DisplayName_FriendlyID entries matched
        ' exactly and case-sensitively; for example, an entry Tuner A_2 excludes the tuner named
        ' Tuner A with ID 2.
        Dim disabledDevicesList As String() = ElvaRia.Components.Configuration.CConfig.DVR.DisabledTuners.Split(New [Char]() {";"c})
        Dim enabledDevicesList As New List(Of XmlDVRTunerAction)(devices.Count)

        Using enumerator As IEnumerator(Of XmlDVRTunerAction) = devices.GetEnumerator()
            While enumerator.MoveNext()
                If Array.IndexOf(disabledDevicesList, GetDeviceUniqueID(enumerator.Current)) < 0 Then
                    enabledDevicesList.Add(enumerator.Current)
                End If
            End While
        End Using

        Return enabledDevicesList
    End Function

    Private Function GetDeviceUniqueID(ByVal device As XmlDVRTunerAction) As String
        Return device.TunerDisplayName & "_" & device.TunerFriendlyID.ToString()
    End Function

#Region "HD Space management"


    Protected Sub OnCheckHDSpace()
        Try
            LnLog("OnCheckHDSpace...")
            ' Counted once per poller, so tuners enabled or disabled during polling don't change
            ' the threshold.
            Dim numberOfEnabledTuners As Integer = GetNumberOfEnabledTuners()
            Log("numberOfEnabledTuners: " & numberOfEnabledTuners.ToString)

            ' The flag is read and cleared here without taking the shared lock.
            While LowHDSpace
                ' sleep for 5 secs
                System.Threading.Thread.Sleep(5000)
                Dim freespace As ULong = Utility.CV247Utility.Instance.GetDVRHardDriveFreeSpaceInByte(ApplicationSource.DVR)

                Log("HD space: " & Utility.CV247Utility.Instance.GetFormattedHDSpace(freespace))

                ' 200 MB per enabled tuner
                Dim minimumspace As ULong = CULng(numberOfEnabledTuners * Utility.CV247Constants.CVDVR_HDSPACE_THRESHHOLD)
                ' The comparison is strictly greater: with 3 enabled tuners, free space must
                ' exceed three times the threshold constant; with none enabled, any free space
                ' above zero clears the flag.
                If freespace > minimumspace Then
                    Log("HD space > " & Utility.CV247Utility.Instance.GetFormattedHDSpace(minimumspace) & ". Set signal...")
                    LowHDSpace = False
                    ' Wakes the control thread so it drains the notifications that accumulated
                    ' while space was low.
                    _queueEvent.Set()
                End If
            End While
            LogLn("OnCheckHDSpace DONE.")
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

#End Region

#Region "Logging Helpers Hooks"

    ''' <summary>
    ''' All four logging hooks write to DVRActionLog's recording log and are overridable, so a
    ''' subclass can redirect them.
    ''' </summary>
    Public Overridable Sub LogException(ByVal ex As System.Exception)
        DVRActionLog.Instance.LogException(DVRActionLog.Instance.RecordingLog, ex)
    End Sub
    Public Overridable Sub LnLog(ByVal msg As String)
        DVRActionLog.Instance.LnLog(DVRActionLog.Instance.RecordingLog, msg)
    End Sub
    Public Overridable Sub Log(ByVal msg As String)
        DVRActionLog.Instance.Log(DVRActionLog.Instance.RecordingLog, msg)
    End Sub
    Public Overridable Sub LogLn(ByVal msg As String)
        DVRActionLog.Instance.LogLn(DVRActionLog.Instance.RecordingLog, msg)
    End Sub

#End Region

End Class
