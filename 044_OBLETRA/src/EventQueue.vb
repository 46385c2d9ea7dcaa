' Keeps a persistent, sorted queue of DVR schedule items. The queue is loaded from an XML file at
' start, rewritten after each change, and handed out per tuner to worker threads. OnStart rebuilds
' the queue and the next-ID counter from the file, and it marks items whose start time has passed
' as expired. SyncAndUpdateQueueByTuner reconciles one tuner's items with a fresh list, while
' GetNextQueuedItem and MarkItemFinished move items through their status. Except OnStart, public
' members that read or change the queue lock one Shared object, so all EventQueue instances
' serialize together.
Option Strict On

Imports OBLETRA.Utility

Public Class EventQueue
    Inherits AbstractService

#Region "Events"

    ''' <summary>
    ''' Raised with a RemovedItem as the sender and empty args, so handlers must cast sender to read
    ''' the tuner ID and whether items were removed.
    ''' </summary>
    Public Event ItemAdded As EventHandler

#End Region

#Region "Properties"

    ''' <summary>
    ''' Kept sorted after loading and after each sync; OnStart relies on the last element in that
    ''' order to seed the ID counter.
    ''' </summary>
    Protected Property CVDVREventQueue() As XmlDVREvent

    ''' <summary>
    ''' Next ID to assign; OnStart seeds it as one past the last loaded item's ID, and it advances
    ''' only when an item is actually added.
    ''' </summary>
    Protected Property ID As Integer

    ''' <summary>
    ''' Reads under the shared lock so a read can't interleave with a sync that removes or reorders
    ''' items.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As XmlDVREvent.QItem
        Get
            SyncLock _syncLockObj
                Return Me.CVDVREventQueue(index)
            End SyncLock
        End Get
    End Property

    Public Overrides Sub Initialize()
        ' The controller must already be registered with ServicesManager; its ScheduleItemExpired
        ' event relabels the matching queued item as expired.
        Dim dvrActionController As DVRActionController = CType(ServicesManager.Default.GetService(GetType(DVRActionController)), DVRActionController)
        AddHandler dvrActionController.ScheduleItemExpired, AddressOf OnScheduleItemExpired
    End Sub

    ''' <summary>
    ''' Shared, so the lock spans every EventQueue instance; Monitor locks are reentrant, which lets
    ''' GetNextQueuedItem call OnScheduleItemExpired while holding it.
    ''' </summary>
    Private Shared _syncLockObj As New Object
    Private Shared itemAddSyncLock As New Object

#End Region

#Region "Methods"

    Public Sub New()
        Me.CVDVREventQueue = New XmlDVREvent
    End Sub

    Public Overrides Sub OnStart(Optional ByVal args() As String = Nothing)
        LnLog("EventQueue:OnStart...")

        If FileName.Exists Then
            Log("Found xml file: " & FileName.FullName)

            Try

                Dim bNeedSaveChanges As Boolean = False

                ' Routes the utility's own logging into the recording log before it reads the
                ' file.
                CV247Utility.Instance.LogFile = DVRActionLog.Instance.RecordingLog

                Dim xmlEvent As XmlDVREvent = CV247Utility.Instance.ReadXmlDVREvent(FileName)

                If (Not IsNothing(xmlEvent)) Then
                    For Each q As XmlDVREvent.QItem In xmlEvent
                        ' Expired items are kept in the queue, only relabelled, and the change is
                        ' persisted further down.
                        If (q.IsScheduleStartTimeExpired()) Then
                            q.Status = ConversionStatus.Expired
                            bNeedSaveChanges = True
                        End If

                        Me.CVDVREventQueue.Add(q)
                    Next

                    Me.CVDVREventQueue.Sort()
                End If

                ' Seeds the counter from the last item in sorted order: if that item's ID is 41,
                ' the next added item gets 42; an empty queue leaves ID at 0.
                If (Me.CVDVREventQueue.Count > 0) Then
                    _ID = Convert.ToInt32(Me.CVDVREventQueue(Me.CVDVREventQueue.Count - 1).ID)
                    System.Threading.Interlocked.Increment(_ID)
                End If

                Log("Queue ID base is set to " & ID.ToString())

                If (bNeedSaveChanges) Then
                    SaveFile()
                End If

                ' Announces startup work only if some item is still queued with a future start;
                ' the event carries just that item's tuner ID.
                Dim validItem As XmlDVREvent.QItem = Me.CVDVREventQueue.Find(Function(p As XmlDVREvent.QItem)
                                                                                 Return p.Status = ConversionStatus.Queued AndAlso _
                                                                                     Not p.IsScheduleStartTimeExpired()
                                                                             End Function)

                If (Not IsNothing(validItem)) Then
                    Log("Valid schedule item: " & validItem.ToString())
                    ' Handler failures are logged here so they don't reach the outer catch, which
                    ' would discard the loaded queue.
                    Try
                        OnItemAdded(New RemovedItem() With {.TunerFriendlyID = validItem.TunerFriendlyID})
                    Catch exItem As Exception
                        LogException(exItem)
                    End Try
                End If

            Catch ex As Exception
                Log("Failed to load serialized converting queue.")
                ' Any load failure drops the in-memory items and overwrites the file with an empty
                ' document, so its previous contents are lost.
                Me.CVDVREventQueue.Clear()
                CreateEmptyDocument()
            End Try
        Else
            Log("Could not found xml file: " & FileName.FullName & ". Create an empty file...")
            CreateEmptyDocument()
        End If

        LogLn("EventQueue:OnStart DONE.")
    End Sub
#End Region

#Region "Event Handlers"

    Private Sub OnScheduleItemExpired(item As XmlDVREvent.QItem)
        SyncLock _syncLockObj
            ' Finds the stored item by equality through IndexOf, so the caller's instance need not
            ' be the same object.
            Me.CVDVREventQueue(Me.CVDVREventQueue.IndexOf(item)).Status = ConversionStatus.Expired
        End SyncLock
    End Sub
#End Region

#Region "Non-Public Properties"

    Protected _fileName As IO.FileInfo = Nothing

    Public Overridable Property FileName() As IO.FileInfo
        Get
            ' Resolved from the watch directory on first read only; assigning a value replaces it
            ' for all later reads and saves.
            If (_fileName Is Nothing) Then
                _fileName = CV247Utility.Instance.GetWatchXMLQueueDVREvent(CV247Utility.Instance.GetCVDVRFileWatchDirectory.FullName)
            End If
            Return _fileName
        End Get
        Set(value As IO.FileInfo)
            _fileName = value
        End Set
    End Property
#End Region

#Region "Non-Public Methods"

    ''' <summary>
    ''' The caller must hold the shared lock. The ID is written onto the item before the checks, so
    ''' a rejected item also carries the current ID while the counter stays put; with ID 42, an
    ''' accepted item gets 42 and ID becomes 43.
    ''' </summary>
    Protected Function CheckAndAddAItemToQueue(value As XmlDVREvent.QItem) As Boolean

        Dim ret As Boolean = False

        AssertNotNull(value, "value")

        'assign ID
        value.ID = Me.ID

        ' Items already present by Contains and items whose start has passed are rejected.
        If Not Me.CVDVREventQueue.Contains(value) AndAlso Not value.IsScheduleStartTimeExpired() Then
            LnLog("A new item. ID: " & value.ID.ToString() & ", " & value.StartTime)
            Me.CVDVREventQueue.Add(value)

            'increase the ID by 1
            System.Threading.Interlocked.Increment(Me.ID)
            ret = True
        End If

        Return ret

    End Function

    Protected Overridable Sub OnItemAdded(item As RemovedItem)
        LnLog("Raising ItemAdded event...")
        ' With no subscribers, RaiseEvent does nothing.
        RaiseEvent ItemAdded(item, EventArgs.Empty)
        LnLog("Raised ItemAdded event.")
    End Sub

    Public Sub MarkItemFinished(value As XmlDVREvent.QItem, success As Boolean)
        SyncLock _syncLockObj
            Dim index As Integer = Me.CVDVREventQueue.IndexOf(value)
            ' The status is set on the caller's object even when it isn't in the queue, and the
            ' file is saved either way.
            value.Status = If(success, ConversionStatus.Finished, ConversionStatus.Failed)
            If (index > -1) Then
                ' Writing back replaces the stored equal item with the caller's instance.
                Me.CVDVREventQueue(index) = value
            End If
            SaveFile()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Remove all items with the same tunerFriendlyID in the queue which are not in newCIList. Add items in newCIList to the queue.
    ''' </summary>
    Public Sub SyncAndUpdateQueueByTuner(tunerFriendlyID As Integer, _
                                         newCIList As IList(Of XmlDVREvent.QItem))


        LnLog("SyncAndUpdateQueueByTuner...")

        Log("tunerFriendlyID: " & tunerFriendlyID.ToString())

        SyncLock _syncLockObj
            ' Copied and sorted so BinarySearch can test membership with the items' own
            ' comparison; a stored item for this tuner that has no match gets a negative result
            ' and is removed.
            Dim ciNewList As New List(Of XmlDVREvent.QItem)(newCIList)
            ciNewList.Sort()

            'check if the item is about to move.
            Dim removedItemCount As Integer = Me.CVDVREventQueue.RemoveAll(Function(p As XmlDVREvent.QItem)
                                                                               Return p.TunerFriendlyID = tunerFriendlyID AndAlso _
                                                                                ciNewList.BinarySearch(p) < 0
                                                                           End Function)

            Dim isListUpdated As Boolean = False

            AssertNotNull(ciNewList, "values")

            For Each value As XmlDVREvent.QItem In ciNewList
                ' Or rather than OrElse, so every new item is tried even after one has been added.
                isListUpdated = isListUpdated Or CheckAndAddAItemToQueue(value)
            Next

            ' Sorts, saves and notifies only when something changed; IsItemRemoved tells listeners
            ' that this tuner lost items.
            If isListUpdated Or removedItemCount > 0 Then
                CVDVREventQueue.Sort()

                SaveFile()

                OnItemAdded(New RemovedItem() With {.TunerFriendlyID = tunerFriendlyID,
                                                    .IsItemRemoved = removedItemCount > 0})
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Write errors are logged and swallowed, so callers carry on with an in-memory queue that may
    ''' be unsaved.
    ''' </summary>
    Protected Overridable Sub SaveFile()
        Try
            CV247Utility.Instance.LogFile = DVRActionLog.Instance.RecordingLog

            CV247Utility.Instance.WriteXmlDVREvent(Me.FileName, CVDVREventQueue)

        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Not wrapped in a Try, so a write failure propagates out of OnStart.
    ''' </summary>
    Protected Overridable Sub CreateEmptyDocument()
        Dim xmlEvent As New XmlDVREvent
        CV247Utility.Instance.WriteXmlDVREvent(Me.FileName(), xmlEvent)
    End Sub

    Protected Sub AssertNotNull(obj As Object, name As String)
        If obj Is Nothing Then
            Throw New ArgumentNullException(name)
        End If
    End Sub

#Region "Logging"
    Protected Overridable Sub LogException(ex As Exception)
        DVRActionLog.Instance.LogException(DVRActionLog.Instance.RecordingLog, ex)
    End Sub

    Protected Overridable Sub LnLog(msg As String)
        DVRActionLog.Instance.LnLog(DVRActionLog.Instance.RecordingLog, msg)
    End Sub

    Protected Overridable Sub Log(msg As String)
        DVRActionLog.Instance.Log(DVRActionLog.Instance.RecordingLog, msg)
    End Sub

    Protected Overridable Sub LogLn(msg As String)
        DVRActionLog.Instance.LogLn(DVRActionLog.Instance.RecordingLog, msg)
    End Sub
#End Region

#End Region

    Public Function IsScheduleItemMostRecent(tunerFriendlyID As Integer,
                                             newScheduleItem As XmlDVREvent.QItem) As Boolean
        SyncLock _syncLockObj

            Dim ret As Boolean = False

            ' Seconds until start as a Double: a start 8 seconds ahead gives 8 <= 10 and returns
            ' True at once, as does any start already in the past.
            If ((newScheduleItem.StartTimeValue().Ticks - Now.Ticks) / TimeSpan.TicksPerSecond <= 10) Then
                Log("newScheduleItem starts soon.")
                Return True
            Else
                ' Otherwise the new item must come first among this tuner's future
                ' schedule-capture items after sorting with DVREventQueueStartTimeComparer; it
                ' gets False if such items exist but it isn't the first by Equals.
                Dim itemList As List(Of XmlDVREvent.QItem) = Me.CVDVREventQueue.FindAll(Function(p As XmlDVREvent.QItem)
                                                                                            Return p.IsScheduleCaptureItem AndAlso _
                                                                                    p.StartTimeValue() > Now() AndAlso _
                                                                                    p.TunerFriendlyID = tunerFriendlyID
                                                                                        End Function)

                ' No future items on the tuner means nothing precedes the new one.
                If (IsNothing(itemList) OrElse itemList.Count = 0) Then
                    ret = True
                Else
                    itemList.Sort(New DVREventQueueStartTimeComparer)
                    ret = newScheduleItem.Equals(itemList(0))
                End If
                Log("Is newScheduleItem the next item: " & ret.ToString())
                Return ret
            End If
        End SyncLock
    End Function

    Public Function Contains(item As XmlDVREvent.QItem) As Boolean
        SyncLock _syncLockObj
            Return Me.CVDVREventQueue.Contains(item)
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the first queued item, in queue order, for the tuner that is not currentItem, is not
    ''' held by a worker thread and has no valid SBE profile; returns Nothing if none qualifies.
    ''' </summary>
    Public Function GetNextQueuedItem(tunerFriendlyID As Integer,
                                       currentItem As XmlDVREvent.QItem,
                                       _workThreads As List(Of DVRWorkThread)) As XmlDVREvent.QItem

        LnLog(String.Format("GetNextQueuedItem [{0}]...", tunerFriendlyID.ToString))

        SyncLock _syncLockObj
            For Each p As XmlDVREvent.QItem In Me.CVDVREventQueue
                'same item, doesnot requeue
                If Not IsNothing(currentItem) AndAlso currentItem Is p Then
                    Continue For
                End If

                If (p.Status = ConversionStatus.Queued AndAlso p.TunerFriendlyID = tunerFriendlyID) Then
                    If (p.IsScheduleStartTimeExpired()) Then
                        ' Expired queued items are relabelled in place and skipped.
                        OnScheduleItemExpired(p)
                        Continue For
                    End If

                    'skip item in the same worker thread or not converting in watch encoding service
                    If IsNothing(_workThreads.Find(Function(t As DVRWorkThread) _
                                                        Not IsNothing(t) AndAlso _
                                                       t.Info Is p)) _
                            AndAlso (Not p.IsValidSBEProfile()) Then
                        LnLog("Return item. ")
                        Return p
                    End If

                    Log("Queued item is under processing or with valid sbe profile.")
                Else
                    Log("Not Queuing.")
                End If
            Next

            LnLog("Found no queued items.")
            LogLn(String.Format("GetNextQueuedItem [{0}] DONE.", tunerFriendlyID.ToString))

            Return Nothing
        End SyncLock

    End Function
End Class
