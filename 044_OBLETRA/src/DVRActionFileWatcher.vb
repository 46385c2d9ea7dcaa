' Watches one XML action file per usable tuner in a shared watch directory and, when a file is
' written, reads its queued actions and hands them to the EventQueue service for that tuner.
' Initialize builds the watchers and a parallel list of device indexes. OnStart creates missing
' files or prunes expired entries before it enables events, and OnPause, OnContinue and OnEnd turn
' the events off or on. Each change event runs OnFileChanged, which serializes work on a shared
' lock and calls AddToQueue, where a per-file last write time filters repeated events. _isRunning,
' guarded by _stateLock, decides whether a watcher is turned back on after an event.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports OBLETRA.Utility

Public Class DVRActionFileWatcher
    Inherits AbstractService
    Protected _watchers As List(Of FileSystemWatcher)
    ''' <summary>
    ''' Keys are compared case-insensitively, so file names that differ only in case share one
    ''' timestamp; an entry is written only after a successful sync in AddToQueue.
    ''' </summary>
    Protected _lastwriteTime As Hashtable = New Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default) ' K: filename  V: last write time
    Protected _conversionType As ConversionType
    ''' <summary>
    ''' Shared, so event handling and OnStart's file preparation are serialized across every
    ''' instance of this class, not only within one.
    ''' </summary>
    Private Shared _syncLockObj As Object = New Object()
    ''' <summary>
    ''' Guards _isRunning between the lifecycle methods and the Finally block in OnFileChanged.
    ''' </summary>
    Private ReadOnly _stateLock As Object = New Object()
    Private _isRunning As Boolean = False
    ''' <summary>
    ''' Parallel to _watchers: entry i is the TunerManager device index for watcher i; both lists
    ''' are filled together in Initialize and read by the same index in OnStart.
    ''' </summary>
    Private _watcherDeviceIndexes As List(Of Integer)

    Public Sub New()
        ' do nothing here
    End Sub

#Region "Start / Stop related"
    ''' <summary>
    ''' Must run before OnStart, which iterates the lists built here; watchers are created with
    ''' events off, so nothing fires until OnStart enables them.
    ''' </summary>
    Public Overrides Sub Initialize()
        LnLog("FileWatcher::Initialize...")

        Dim dvrTunerMgr As TunerManager

        Dim watchPath As DirectoryInfo = CV247Utility.Instance.GetCVDVRFileWatchDirectory()
        Log("WatchPath: " & watchPath.FullName)
        CV247Utility.Instance.CreateDirectory(watchPath)
        ' Refresh updates the cached state of watchPath after the directory may have just been
        ' created.
        watchPath.Refresh()

        dvrTunerMgr = ServicesManager.Default.GetService(GetType(TunerManager))
        _watchers = New List(Of FileSystemWatcher)(dvrTunerMgr.TunerDevices.Count)
        _watcherDeviceIndexes = New List(Of Integer)(dvrTunerMgr.TunerDevices.Count)

        For Each _tuner As TunerInfo In CV247Settings.Settings.Tuners
            ' A tuner is watched only if its Id is within the device count and it is accessible;
            ' with 2 devices, a tuner with Id 3 is logged as ignored and gets no watcher.
            If _tuner.Id <= dvrTunerMgr.TunerDevices.Count AndAlso _tuner.Accessiable Then
                Dim watcher As New System.IO.FileSystemWatcher
                watcher.Path = watchPath.FullName
                ' Only last-write changes reach Changed, and Created is handled too, so one write
                ' can raise two events; the time check in AddToQueue absorbs the second.
                watcher.NotifyFilter = IO.NotifyFilters.LastWrite
                watcher.Filter = GetTunerWatchFile(_tuner)
                AddHandler watcher.Created, AddressOf OnFileChanged
                AddHandler watcher.Changed, AddressOf OnFileChanged

                Log("File to watch: " & IO.Path.Combine(watcher.Path, watcher.Filter))

                _watchers.Add(watcher)
                ' TunerManager numbers its devices 1..N by position, so tuner Id n is device n - 1.
                _watcherDeviceIndexes.Add(_tuner.Id - 1)
            Else
                Log("Ingores " & _tuner.WatchFile)
            End If
        Next

        LogLn("FileWatcher::Initialize DONE.")
    End Sub

    ''' <summary>
    ''' Skips the name if its last write time is within 500 ms of the last processed write.
    ''' Otherwise it finds the first accessible tuner whose watch file matches the name
    ''' case-insensitively, converts that tuner's queued items and syncs them. Only the first
    ''' matching tuner is handled.
    ''' </summary>
    Protected Sub AddToQueue(ByVal filename As String)
        ' Points the utility's log output at the recording log for anything it logs during this
        ' call.
        CV247Utility.Instance.LogFile = DVRActionLog.Instance.RecordingLog

        Dim fullname As String = IO.Path.Combine(CV247Utility.Instance.GetCVDVRFileWatchDirectory().FullName, filename)
        Dim newTime As DateTime = System.IO.File.GetLastWriteTime(fullname)
        ' A file not seen before gets DateTime.MinValue, so the difference is huge and its first
        ' event always proceeds.
        Dim oldTime As DateTime = If(_lastwriteTime.Contains(filename), CDate(_lastwriteTime(filename)), DateTime.MinValue)
        Dim timediff As TimeSpan = newTime.Subtract(oldTime)
        ' If the stored time is t, a write at t plus 300 ms is dropped and a write at t plus 800
        ' ms is processed; a write time earlier than t gives a negative difference and is also
        ' dropped.
        If timediff.TotalMilliseconds < 500 Then
            LnLog("Redundant event.")
            Log("newTime: " & CV247Utility.Instance.ToLongTimeShortDateString(newTime) & ", ticks: " & newTime.Ticks.ToString())
            Log("oldTime: " & CV247Utility.Instance.ToLongTimeShortDateString(oldTime) & ", ticks: " & oldTime.Ticks.ToString())
            Log("Time diff: " & timediff.TotalMilliseconds.ToString() & " milli-seconds")
            Exit Sub
        End If


        For Each _tuner As TunerInfo In CV247Settings.Settings.Tuners
            LnLog("Next tuner...")
            Log(_tuner.Name)
            If CaseInsensitiveComparer.Default.Compare(filename, GetTunerWatchFile(_tuner)) = 0 AndAlso _tuner.Accessiable Then
                Try
                    Dim xmlTunerActions As XmlDVRTunerAction = CV247Utility.Instance.ReadXmlDVRTunerAction(Convert.ToByte(_tuner.FriendlyID), DVR_STAKEHOLDER.TUNER_STAKEHOLDER)
                    ' A null result ends processing without storing the timestamp, so the next
                    ' event for this file is checked again.
                    If IsNothing(xmlTunerActions) Then
                        ' The FileWatch is disabled.
                        Log("FileWatch is disabled. Return")
                        Exit Sub
                    Else
                        Log("FileWatch is enabled. Continue...")
                    End If

                    Log("XmlDVRTunerAction is deserialized.")
                    Dim newQueueItems As New List(Of XmlDVREvent.QItem)
                    For Each _item As TunerConfig.Tuner In xmlTunerActions.ItemQueue
                        LnLog("Next item: " + _item.Action.ToString() & ":" & _item.ONID.ToString() & ":" & _item.TSID.ToString() & ":" & _item.SID.ToString() & ", start at: " & _item.StartTime)
                        Try

                            ' Each item is copied field by field; an item that fails is logged and
                            ' skipped while the others are still synced.
                            Dim newItem As New XmlDVREvent.QItem
                            newItem.TunerFriendlyID = xmlTunerActions.TunerFriendlyID
                            newItem.Action = _item.Action
                            newItem.VideoSource = _item.VideoSource
                            newItem.Channel = _item.SubChannel
                            newItem.ONID = _item.ONID
                            newItem.TSID = _item.TSID
                            newItem.SID = _item.SID
                            newItem.StartTime = _item.StartTime
                            newItem.StartTimeActual = _item.StartTimeActual
                            newItem.StopTime = _item.StopTime
                            newItem.Frequency = _item.Frequency
                            newItem.IsValidSBEProfile = _item.IsValidSBEProfile

                            newQueueItems.Add(newItem)
                        Catch ex As Exception
                            LogLn("Encountered an exception in converting a Program xml node into XmlDVRTunerAction obj!" & vbCrLf & ex.ToString())
                        End Try
                    Next

                    LnLog("Found " & newQueueItems.Count & " valid tuner nodes.")

                    ' sync the QueueItems with the tuner
                    SyncQueue(xmlTunerActions.TunerFriendlyID, newQueueItems)

                    ' Remember new timestamp
                    _lastwriteTime(filename) = newTime

                Catch ex As Exception
                    ' Any exception from reading or syncing lands here before _lastwriteTime is
                    ' updated, so the next write to the file is not filtered out.
                    LogException(ex)
                End Try
                ' Leaves after the first matching tuner, whether it succeeded or not.
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' The sender stops raising events while the file is processed, so changes made meanwhile are
    ''' not reported. Finally turns events back on even after an exception, unless the service was
    ''' paused or ended meanwhile.
    ''' </summary>
    Protected Overridable Sub OnFileChanged(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        Dim watcher As FileSystemWatcher = Nothing

        Try
            ' The cast is inside Try, so a sender of another type lands in Catch with watcher
            ' still Nothing, and Finally then skips it.
            watcher = CType(sender, FileSystemWatcher)

            watcher.EnableRaisingEvents = False

            ' The lock is shared, so events from different tuner files are processed one at a time
            ' and wait while OnStart prepares the files.
            SyncLock _syncLockObj
                ' Sets the thread culture to the configured one before the logging and date
                ' handling in AddToQueue.
                Threading.Thread.CurrentThread.CurrentCulture = CV247Utility.Instance().CVCultureInfo.DotNetCultureInfo

                LnLog("FileChange: " & e.Name)

                AddToQueue(e.Name)
            End SyncLock
        Catch ex As Exception
            LogException(ex)
        Finally
            SyncLock _stateLock
                If Not IsNothing(watcher) AndAlso _isRunning Then watcher.EnableRaisingEvents = True
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Prepares each watched file under the shared lock, then sets _isRunning and enables events.
    ''' The flag is set first, so a handler that finishes just afterwards sees it true and turns its
    ''' watcher back on. Any exception is logged; if it comes before the enable loop, all watchers
    ''' stay off.
    ''' </summary>
    Public Overrides Sub OnStart(Optional ByVal args() As String = Nothing)

        Try
            LnLog("FileWatch::OnStart...")
            SyncLock _syncLockObj  ' for WatchTuner file
                Dim dvrTunerMgr As TunerManager = ServicesManager.Default.GetService(GetType(TunerManager))
                ' Watcher i belongs to the device recorded for it in _watcherDeviceIndexes.
                For i As Integer = 0 To _watchers.Count - 1
                    Dim d As Integer = _watcherDeviceIndexes(i)
                    Dim wFile As New FileInfo(Path.Combine(_watchers(i).Path, _watchers(i).Filter))
                    ' A missing file is created holding only the tuner identity fields set below.
                    If Not wFile.Exists Then
                        Log("Could not find watch file! Create empty one...")
                        Dim nTunerActions As New XmlDVRTunerAction

                        ' Before serialization, the properties of *Tuners in the objTunerActions* should be set.
                        nTunerActions.TunerFriendlyID = dvrTunerMgr.TunerDevices(d).FriendlyID
                        nTunerActions.TunerDisplayName = dvrTunerMgr.TunerDevices(d).Name.ToString()
                        nTunerActions.PrecedentDiffTunersNumber = dvrTunerMgr.GetNumberOfPrecedentDifferentTuners(Convert.ToByte(nTunerActions.TunerFriendlyID))
                        CV247Utility.Instance.WriteXmlDVRTunerAction(nTunerActions, DVR_STAKEHOLDER.TUNER_STAKEHOLDER, Convert.ToByte(dvrTunerMgr.TunerDevices(d).FriendlyID))
                    Else
                        Log("Found watch file: " & wFile.FullName)

                        Dim watchFile As FileInfo = CV247Utility.Instance().GetWatchXMLQueueDVRAction(CV247Utility.Instance.GetCVDVRFileWatchDirectory().FullName, Convert.ToByte(dvrTunerMgr.TunerDevices(d).FriendlyID))
                        Dim tunerActions As XmlDVRTunerAction = CV247Utility.Instance.ReadXmlDVRTunerAction(watchFile)

                        ' Removes the outdated schedules.
                        Dim numberOfRemoved As Integer = tunerActions.RemoveAll(Function(t As TunerConfig.Tuner) Not t.IsValidOutputFile() AndAlso Not t.IsValidOutputFile() AndAlso t.IsScheduleStartTimeExpired())
                        If numberOfRemoved > 0 Then
                            Log(String.Format("Removed {0} outdated items from {1}", numberOfRemoved.ToString(), wFile.Name))
                            CV247Utility.Instance.WriteXmlDVRTunerAction(tunerActions, DVR_STAKEHOLDER.TUNER_STAKEHOLDER, Convert.ToByte(dvrTunerMgr.TunerDevices(d).FriendlyID))
                        End If
                    End If
                Next
            End SyncLock

            SyncLock _stateLock
                _isRunning = True
            End SyncLock
            For Each _watch As FileSystemWatcher In _watchers
                _watch.EnableRaisingEvents = True
            Next

            LogLn("FileWatch::OnStart DONE.")
        Catch ex As Exception
            LogException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the flag before disabling, so a handler still running will not turn its watcher back
    ''' on in its Finally.
    ''' </summary>
    Public Overrides Sub OnPause()
        SyncLock _stateLock
            _isRunning = False
        End SyncLock
        For Each _watch As FileSystemWatcher In _watchers
            _watch.EnableRaisingEvents = False
        Next
    End Sub

    ''' <summary>
    ''' For each watched file, drops restart, scan, stop and deleted-recording items and clears the
    ''' SBE profile of the rest, writing the file back only if something changed. Exceptions from
    ''' reading or writing a file are not caught here and reach the caller.
    ''' </summary>
    Public Overrides Sub OnEnd()
        LnLog("FileWatch::OnEnd...")

        SyncLock _stateLock
            _isRunning = False
        End SyncLock
        For Each _watch As FileSystemWatcher In _watchers
            _watch.EnableRaisingEvents = False

            Dim xmlFile As New FileInfo(System.IO.Path.Combine(_watch.Path, _watch.Filter))
            Dim xmlTunerActions As XmlDVRTunerAction = CV247Utility.Instance.ReadXmlDVRTunerAction(xmlFile)
            Dim isDirty As Boolean = False

            ' remove invalid nodes first
            If xmlTunerActions.ItemQueue.RemoveAll(Function(t As TunerConfig.Tuner) t.Action = TunerActions.RESTART_CAPTURE OrElse t.IsScanDVBT() OrElse t.IsTunerAction_STOP_CAPTURE() OrElse t.IsTunerRecordingDeleted()) > 0 Then isDirty = True

            ' clear SBEProfile of Tuner.
            Dim newCIList As List(Of TunerConfig.Tuner) = xmlTunerActions.ItemQueue.FindAll(Function(t As TunerConfig.Tuner) t.IsValidSBEProfile())
            ' Any item with a valid profile marks the file dirty.
            For Each _item As TunerConfig.Tuner In newCIList
                _item.SBEProfile = String.Empty
                isDirty = True
            Next

            ' Remove the file of ScanDVBTProgressFile.
            Try
                ' Looks up the scan progress file for tuner ID_1 on every pass through the loop; a
                ' failure to delete is logged and does not stop the rest of the cleanup.
                Dim scanDVBTProgressFile As FileInfo = CV247Utility.Instance.GetTunerScanDVBTProgressFile(CV247Utility.Instance().GetCVDVRFileWatchDirectory().FullName, OBLETRA.Utility.TunerEnum.ID_1)
                If scanDVBTProgressFile.Exists Then scanDVBTProgressFile.Delete()
            Catch ex As Exception
                LogException(ex)
            End Try

            ' Writes the serialized tuner action.
            If isDirty Then CV247Utility.Instance.WriteXmlDVRTunerAction(xmlTunerActions, DVR_STAKEHOLDER.TUNER_STAKEHOLDER, _watch.Filter.Substring(1, 1))

        Next

        LogLn("FileWatch::OnEnd DONE.")
    End Sub

    ''' <summary>
    ''' Mirrors OnPause: sets the flag first, then turns events on.
    ''' </summary>
    Public Overrides Sub OnContinue()
        SyncLock _stateLock
            _isRunning = True
        End SyncLock
        For Each _watch As FileSystemWatcher In _watchers
            _watch.EnableRaisingEvents = True
        Next
    End Sub

    ''' <summary>
    ''' Used both as the watcher filter in Initialize and as the match key in AddToQueue, so an
    ''' override changes both together.
    ''' </summary>
    Protected Overridable Function GetTunerWatchFile(ByVal _tuner As TunerInfo) As String
        Return _tuner.WatchFile
    End Function
#End Region

#Region "Others"

    ''' <summary>
    ''' Hands the converted items to the EventQueue service, which updates the queue entries for
    ''' that tuner.
    ''' </summary>
    Protected Overridable Sub SyncQueue(ByVal tunerFriendlyID As Integer, ByVal newCIList As IList(Of XmlDVREvent.QItem))
        LnLog("SyncQueue...")
        Dim queue As EventQueue = ServicesManager.Default.GetService(GetType(EventQueue))
        queue.SyncAndUpdateQueueByTuner(tunerFriendlyID, newCIList)
        LogLn("SyncQueue DONE.")
    End Sub

    ''' <summary>
    ''' All logging helpers write to the recording log listener, and they write nothing while it is
    ''' Nothing.
    ''' </summary>
    Protected Overridable Sub LogException(ByVal ex As Exception)
        DVRActionLog.Instance.LogException(DVRActionLog.Instance.RecordingLog, ex)
    End Sub

    Protected Overridable Sub LnLog(ByVal msg As String)
        DVRActionLog.Instance.LnLog(DVRActionLog.Instance.RecordingLog, msg)
    End Sub

    Protected Overridable Sub Log(ByVal msg As String)
        DVRActionLog.Instance.Log(DVRActionLog.Instance.RecordingLog, msg)
    End Sub

    Protected Overridable Sub LogLn(ByVal msg As String)
        DVRActionLog.Instance.LogLn(DVRActionLog.Instance.RecordingLog, msg)
    End Sub

#End Region

End Class
