' Keeps one saved queue of tuner action items per tuner and turns status changes reported for
' those items into events. Instance hands out one shared queue per tuner and hooks that tuner's
' record control when it first creates it; OnStart then loads and sorts the saved XML queue and
' seeds the ID counter. OnAddTunerAction and SyncAndUpdateQueueByTuner both pass items to
' CheckAndAddAItemToQueue, which either appends a new item or replaces a known one and raises an
' event chosen by its status. Methods that change the queue write all of it back through SaveFile.
Imports System.Threading
Imports OBLETRA
Imports OBLETRA.Utility

Imports CaptureAndConvert
Imports CaptureAndConvert.Utilities

''' <summary>
''' Also acts as a collection of Tuner items: the ICollection members at the end read and change
''' TunerActionQueue.ItemQueue directly, with no locking and no saving.
''' </summary>
Public Class ActionQueue
    Inherits AbstractService
    Implements System.Collections.Generic.ICollection(Of OBLETRA.TunerConfig.Tuner), IDisposable


    Public Event UpdateValidSBEProfile As EventHandler 'dvr update its SBE for lvi.
    Public Event AddedCaptureItem As EventHandler
    Public Event ScheduleItemInitialized As EventHandler

    ''' <summary>
    ''' Raised only while the item's stop time is less than half a second past; see
    ''' OnActionItemFailed.
    ''' </summary>
    Public Event ActionItemFailed As EventHandler
    Public Event ActionItemScanDVBTDone As EventHandler

    ''' <summary>
    ''' Nothing in this class reads or sets this flag.
    ''' </summary>
    Public Property Cleared As Boolean = False
    ''' <summary>
    ''' Holds the in-memory queue. OnStart swaps it for the object read from disk, so from then on
    ''' TunerFriendlyID and TunerDisplayName come from the loaded file.
    ''' </summary>
    Protected Property TunerActionQueue As New XmlDVRTunerAction

    ''' <summary>
    ''' Counter for the next ID given to a new item. OnStart seeds it through its backing field _ID,
    ''' each added item moves it up by one, and CheckAndAddAItemToQueue uses it modulo 256.
    ''' </summary>
    Protected Property ID As Integer

    ''' <summary>
    ''' Passes the index straight to the queue object's default indexer.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As TunerConfig.Tuner
        Get
            Return TunerActionQueue(index)
        End Get
    End Property

    ''' <summary>
    ''' Shared by every tuner's queue, so MarkItemFinished, SyncAndUpdateQueueByTuner and SaveFile
    ''' on different tuners wait for each other. SyncLock can be re-entered on the same thread, so
    ''' the nested SaveFile calls in those methods don't deadlock.
    ''' </summary>
    Private Shared _syncLockObj As New Object
    ''' <summary>
    ''' Shared by every tuner's queue, so CheckAndAddAItemToQueue runs on only one tuner at a time.
    ''' </summary>
    Private Shared itemAddSyncLock As New Object

    Public Overloads ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of TunerConfig.Tuner).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Protected _fileName As System.IO.FileInfo = Nothing
    ''' <summary>
    ''' Built on the first read from the DVR watch directory and the queue's tuner ID, then cached.
    ''' Setting it replaces the cached path, and all later reads return that value.
    ''' </summary>
    Public Overridable Property FileName() As System.IO.FileInfo
        Get
            If _fileName Is Nothing Then
                _fileName = CV247Utility.Instance.GetWatchXMLQueueDVRAction(CV247Utility.Instance.GetCVDVRFileWatchDirectory().FullName, TunerActionQueue.TunerFriendlyID)

            End If
            Return _fileName
        End Get
        Set(ByVal value As System.IO.FileInfo)
            _fileName = value
        End Set
    End Property

    Public ReadOnly Property TunerFriendlyID As Byte
        Get
            Return TunerActionQueue.TunerFriendlyID
        End Get
    End Property

    Protected _tunerDisplayName As String = String.Empty
    Public ReadOnly Property TunerDisplayName As String
        Get
            Return TunerActionQueue.TunerDisplayName
        End Get
    End Property

    ''' <summary>
    ''' One slot per tuner, at index tunerFriendlyID - 1. Slots stay Nothing until Instance fills
    ''' them, and Dispose empties them again.
    ''' </summary>
    Private Shared _instance As IList(Of ActionQueue)

#Region "Constructor / singleton"
    ''' <summary>
    ''' Protected, so queues are only made through Instance. The new queue starts with an empty item
    ''' list and an ID counter of 0.
    ''' </summary>
    Protected Sub New(ByVal _tunerFriendlyID As Byte)
        TunerActionQueue.TunerFriendlyID = _tunerFriendlyID
    End Sub

    ''' <summary>
    ''' Out-of-range IDs are clamped rather than rejected: 0 becomes 1, and anything above
    ''' CVDVR_MAX_SUPPORT_TUNERS becomes that maximum.
    ''' </summary>
    Public Shared Function Instance(ByVal tunerFriendlyID As Byte) As ActionQueue
        If tunerFriendlyID > CV247Constants.CVDVR_MAX_SUPPORT_TUNERS Then tunerFriendlyID = CV247Constants.CVDVR_MAX_SUPPORT_TUNERS
        If tunerFriendlyID < 1 Then tunerFriendlyID = 1

        If IsNothing(_instance) Then
            ' The list is created with six empty slots, so slot assignment by index works without
            ' any Add.
            _instance = New List(Of ActionQueue)(6)
            For index = 0 To 5
                _instance.Add(Nothing)
            Next
        End If

        If IsNothing(_instance.Item(tunerFriendlyID - 1)) Then
            ' The record control is hooked only when the slot is first filled, so repeated
            ' Instance calls for the same tuner don't add the events twice.
            _instance(tunerFriendlyID - 1) = New ActionQueue(tunerFriendlyID)

            'hook up action queue event to tuner control
            CDVRRecordControl.Instance(tunerFriendlyID).SetActionQueueEvents(tunerFriendlyID, True)
        End If

        Return _instance(tunerFriendlyID - 1)

    End Function

    ''' <summary>
    ''' Adds or removes OnAddTunerAction on the record control's AddTunerAction event. The handler
    ''' target comes from ActionQueue.Instance, which can create the queue if its slot is empty.
    ''' </summary>
    Public Shadows Sub SetDVRControllerEvents(ByVal m_tunerFriendlyID As Byte, ByVal enable As Boolean)
        If enable Then
            AddHandler CDVRRecordControl.Instance(TunerFriendlyID).AddTunerAction, AddressOf ActionQueue.Instance(TunerFriendlyID).OnAddTunerAction
        Else
            RemoveHandler CDVRRecordControl.Instance(TunerFriendlyID).AddTunerAction, AddressOf ActionQueue.Instance(TunerFriendlyID).OnAddTunerAction
        End If
    End Sub

    ''' <summary>
    ''' Same as SetDVRControllerEvents, but the AddTunerAction source is the schedule-item manager
    ''' for the given tuner.
    ''' </summary>
    Public Sub SetScheduleItemManagerEvents(ByVal m_tunerFriendlyID As Byte, ByVal enable As Boolean)
        If enable Then
            AddHandler addScheduleItemForManagedCPP.Instance(m_tunerFriendlyID).AddTunerAction, AddressOf ActionQueue.Instance(m_tunerFriendlyID).OnAddTunerAction
        Else
            RemoveHandler addScheduleItemForManagedCPP.Instance(m_tunerFriendlyID).AddTunerAction, AddressOf ActionQueue.Instance(m_tunerFriendlyID).OnAddTunerAction
        End If
    End Sub

#End Region

    Public Overrides Sub Initialize()

    End Sub
    ''' <summary>
    ''' Call after Instance and before relying on item IDs: it replaces the in-memory queue with the
    ''' saved one and sorts it. A missing file only logs; nothing is created here, and the queue
    ''' stays as the constructor left it.
    ''' </summary>
    Public Overrides Sub OnStart()
        LnLog("ActionQueue:OnStart...")
        If FileName.Exists Then
            Log("Found xml file: " & FileName.FullName)
            Try
                ' An unreadable file reads as Nothing; it takes the Catch below, so the queue is kept.
                Dim read As XmlDVRTunerAction = CV247Utility.Instance.ReadXmlDVRTunerAction(FileName)
                If IsNothing(read) Then Throw New IO.InvalidDataException(FileName.FullName)
                TunerActionQueue = read
                ' Sorting here means the Find and First calls in the query methods see items in
                ' the comparer's order.
                TunerActionQueue.Sort(New DVRTunerScheduleStartTimeComparer)
                If TunerActionQueue.ItemQueue.Count > 0 Then
                    ' The next new item gets the highest ID in the queue plus one. If that ID is
                    ' 12, new IDs start at 13. An empty or unreadable file leaves
                    ' the base at 0.
                    _ID = TunerActionQueue.ItemQueue.Max(Function(p1 As OBLETRA.TunerConfig.Tuner) CInt(p1.ID))
                    Interlocked.Increment(_ID)
                End If
                Log("Queue ID base is set to " & ID.ToString)
            Catch ex As Exception
                Log("Failed to de-serialize: " & FileName.FullName)
                Clear()
            End Try
        Else
            Log("Could not found xml file: " & FileName.FullName & ". Create an empty file...")
        End If

        LogLn("ActionQueue:OnStart DONE.")

    End Sub
    'handle by event.
    Protected Sub OnAddTunerAction(ByVal sender As Object, ByVal e As System.EventArgs)
        LnLog("OnAddTunerAction...")

        ' The sender must be a TunerScheduleItem. Any other type throws InvalidCastException from
        ' CType.
        Dim t As TunerScheduleItem = CType(sender, TunerScheduleItem)
        ' Every queue may be hooked to the same source, so each queue ignores items meant for
        ' other tuners.
        If t.tunerFriendlyID <> TunerActionQueue.TunerFriendlyID Then Return

        'assert no more ScanDVBT item in the list.
        Me.TunerActionQueue.ItemQueue.RemoveAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsScanDVBT)

        'assert only one item with start_schedule_item.
        If Not (t.m_tuner.IsTunerAction_START_CAPTURE_SCHEDULE) Then
            ' An incoming item that is not a schedule-start action removes every queued
            ' START_CAPTURE_SCHEDULE item.
            Me.TunerActionQueue.ItemQueue.RemoveAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.Action = OBLETRA.TunerActions.START_CAPTURE_SCHEDULE)
        End If

        ' The removals above are written to disk only when an item was newly added here. Otherwise
        ' they stay in memory until a later SaveFile.
        If CheckAndAddAItemToQueue(t.m_tuner) Then
            TunerActionQueue.Sort(New DVRTunerScheduleStartTimeComparer)
            SaveFile()
        End If

        LogLn("OnAddTunerAction done.")
    End Sub

    ''' <summary>
    ''' Returns True only when value was appended and neither raised an event nor was marked failed,
    ''' so callers sort and save only then. A known item is replaced in place and dispatched by
    ''' Status. A new item whose schedule start has already expired is dropped silently. Throws
    ''' ArgumentNullException for Nothing.
    ''' </summary>
    Protected Function CheckAndAddAItemToQueue(ByVal value As OBLETRA.TunerConfig.Tuner) As Boolean
        SyncLock itemAddSyncLock
            Dim hasNewItem As Boolean = False
            AssertNotNull(value, "value")
            ' Tuner IDs are bytes, so the counter wraps: the item after ID 255 gets ID 0. This
            ' also overwrites the ID of an item that is already queued, before the Contains check
            ' runs.
            value.ID = CByte(ID Mod 256)

            ' Matching here and in IndexOf uses the Tuner type's own equality, so the stored
            ' object and value can be different instances.
            If Contains(value) Then
                LnLog("A old item. ID: " + vbNewLine + value.ToString)
                ' The stored object is replaced by value, so later queries return the newest copy
                ' and its status.
                TunerActionQueue(TunerActionQueue.ItemQueue.IndexOf(value)) = value
                Select Case value.Status
                    ' Each case checks the item's flags again before raising, so a status without
                    ' the matching flags raises nothing.
                    Case OBLETRA.TunerWorkStates.TUNER_STATUS_VALID_SBE_PROFILE
                        If value.IsValidSBEProfile() AndAlso value.IsTunerAction_START_PREVIEW Then
                            OnValidSBEProfileUpdated(value)
                        End If
                    Case OBLETRA.TunerWorkStates.TUNER_STATUS_VALID_OUTPUT_FILE
                        If (value.IsValidSBEProfile AndAlso value.IsValidOutputFile) Then
                            OnAddNewCapturedItem(value)
                        End If

                    Case OBLETRA.TunerWorkStates.TUNER_STATUS_START_SCHEDULE_ITEM_CAPTURING
                        If value.IsTunerScheduleCapturingInitialised Then
                            OnScheduleItemInitialized(value)
                        End If

                    Case OBLETRA.TunerWorkStates.TUNER_STATUS_START_MANUAL_ITEM_CAPTURING
                        If value.IsValidSBEProfile AndAlso value.IsTunerScheduleCapturingStarted Then
                            OnValidSBEProfileUpdated(value)
                        End If

                    Case OBLETRA.TunerWorkStates.TUNER_STATUS_FINISH_SCAN_DVBT, OBLETRA.TunerWorkStates.TUNER_STATUS_SCAN_DVBT_NO_SIGNAL
                        If value.IsScanDVBTDone Then
                            OnScanDVBTDone(value)
                        End If

                    Case OBLETRA.TunerWorkStates.TUNER_STATUS_FAILURE, OBLETRA.TunerWorkStates.TUNER_STATUS_INTERRUPTED
                        OnActionItemFailed(value)

                    Case OBLETRA.TunerWorkStates.TUNER_STATUS_NEW_OUTPUTFILE_REJECTED,
                        OBLETRA.TunerWorkStates.TUNER_STATUS_NEW_OUTPUTFILE_REJECT_NEED_FILE_DELETION
                        ' Takes no item: it sweeps the whole queue for recordings flagged as
                        ' deleted.
                        OnActionItemDisposed()

                    ' Statuses not listed in any case fall through without logging or raising
                    ' anything.
                    Case OBLETRA.TunerWorkStates.TUNER_STATUS_NO_WORK_ITEM, OBLETRA.TunerWorkStates.TUNER_STATUS_START_SCAN_DVBT, _
                        OBLETRA.TunerWorkStates.TUNER_STATUS_READY_TO_CAPTURE
                        'do nothing
                        Log("Do nothing")

                End Select
            Else
                ' This branch is empty on purpose: an expired item is neither queued nor reported,
                ' and the method returns False.
                If value.IsScheduleStartTimeExpired Then 'or manual item done!
                Else
                    LnLog("A new item. ID: " & value.ID.ToString & ", " & value.StartTime)
                    Add(value)
                    Interlocked.Increment(ID)

                    If value.IsValidSBEProfile Then
                        Log("new item: " + value.ToString())
                        OnValidSBEProfileUpdated(value)
                    ElseIf value.IsTunerStatus_TUNER_FAILED Then
                        OnActionItemFailed(value)
                    Else
                        hasNewItem = True

                    End If
                End If
            End If
            Return hasNewItem
        End SyncLock
    End Function

    Protected Sub OnScanDVBTDone(ByVal tunerItem As TunerConfig.Tuner)
        ' Each event's sender is a new TunerScheduleItem that wraps the item with this queue's
        ' tuner ID, and EventArgs.Empty is passed as the args.
        Dim workItem As TunerScheduleItem = New TunerScheduleItem() With {.m_tuner = tunerItem, .tunerFriendlyID = TunerActionQueue.TunerFriendlyID}
        RaiseEvent ActionItemScanDVBTDone(workItem, EventArgs.Empty)
    End Sub

    Protected Sub OnActionItemFailed(ByVal tunerItem As TunerConfig.Tuner)
        Dim now As DateTime = DateAndTime.Now
        ' The half-second grace lets a failure reported right at the stop time still get through.
        ' With stop time T, a failure at T+0.4s raises the event, and one at T+1s only logs.
        If now <= tunerItem.StopTimeValue.AddMilliseconds(500) Then
            Dim workItem As TunerScheduleItem = New TunerScheduleItem() With {.m_tuner = tunerItem, .tunerFriendlyID = TunerActionQueue.TunerFriendlyID}
            RaiseEvent ActionItemFailed(workItem, EventArgs.Empty)
        Else
            Log("passed stop time, no ActionItemFailed event was raised.")
        End If

    End Sub

    Protected Overridable Sub OnValidSBEProfileUpdated(ByVal tunerItem As TunerConfig.Tuner)
        Dim workItem As TunerScheduleItem = New TunerScheduleItem() With {.m_tuner = tunerItem, .tunerFriendlyID = TunerActionQueue.TunerFriendlyID}
        RaiseEvent UpdateValidSBEProfile(workItem, EventArgs.Empty)
    End Sub


    Protected Overridable Sub OnAddNewCapturedItem(ByVal tunerItem As TunerConfig.Tuner)
        Log("OutputFile updated!" + tunerItem.ToString())

        Dim workItem As TunerScheduleItem = New TunerScheduleItem() With {.m_tuner = tunerItem, .tunerFriendlyID = TunerActionQueue.TunerFriendlyID}
        RaiseEvent AddedCaptureItem(workItem, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Deletes the capture file of every queue item flagged IsTunerRecordingDeleted, then removes
    ''' those items and saves as the DVR service. External items lose their queue entry but keep
    ''' their file.
    ''' </summary>
    Protected Sub OnActionItemDisposed()
        Try
            LnLog("OnActionItemDisposed...")
            Dim toDeleteRecordedItems As List(Of TunerConfig.Tuner)
            toDeleteRecordedItems = Me.TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsTunerRecordingDeleted)
            For Each item As TunerConfig.Tuner In toDeleteRecordedItems
                If Not item.IsExternalItem Then
                    ' The file path is the tuner's capture directory joined with the item's
                    ' OutputFile name.
                    Dim file As New System.IO.FileInfo(System.IO.Path.Combine(DirectShowUtils.Instance().GetTunerCaptureDiretory(TunerFriendlyID).FullName, item.OutputFile))
                    ' FileInfo.Delete does not throw when the file is already gone. If it throws
                    ' for another reason, the Catch logs it and the queue removal below is
                    ' skipped.
                    file.Delete()
                End If
            Next

            If TunerActionQueue.ItemQueue.RemoveAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsTunerRecordingDeleted) > 0 Then
                SaveFile(DVR_STAKEHOLDER.DVR_SERVICE)
            End If
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    Protected Sub OnScheduleItemInitialized(ByVal tunerItem As TunerConfig.Tuner)
        Dim now As DateTime = DateAndTime.Now

        ' Strictly before the stop time; an item that has reached it raises nothing.
        If now < tunerItem.StopTimeValue() Then
            Dim workItem As New TunerScheduleItem() With {.m_tuner = tunerItem, .tunerFriendlyID = TunerActionQueue.TunerFriendlyID}
            RaiseEvent ScheduleItemInitialized(workItem, EventArgs.Empty)
        Else
            Log("passed stop, no ActionItemFailed event.")
        End If

    End Sub

    ''' <summary>
    ''' No disposed item in the queue.
    ''' </summary>
    Public Sub MarkItemFinished(ByVal value As TunerConfig.Tuner, ByVal success As Boolean)
        ' The item is saved even when it isn't queued, so the current queue is written either way.
        SyncLock _syncLockObj
            Dim index As Integer = TunerActionQueue.IndexOf(value)
            If index > -1 Then
                TunerActionQueue(index) = value
            End If

            SaveFile()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Raise an event of itemActionFailed;
    ''' </summary>
    Public Sub SyncAndUpdateQueueByTuner(ByVal tunerFriendlyID As System.Byte, ByVal newCIList As System.Collections.Generic.ICollection(Of OBLETRA.TunerConfig.Tuner))
        ' Brings the local queue in line with the given list. Local items missing from it are
        ' dropped, and local items with a valid SBE profile get their profile blanked. Then the
        ' first unfinished local item whose status differs from its incoming copy goes through
        ' CheckAndAddAItemToQueue. Only one such item is handled per call.
        SyncLock _syncLockObj
            'assume this newCIList is in sort order.
            Dim newItemQueue = newCIList.ToList
            ' Sorting the copy changes only the local list; the caller's collection keeps its own
            ' order.
            newItemQueue.Sort(New DVRTunerScheduleStartTimeComparer)
            AssertNotNull(newItemQueue, "values")

            ' After this step every local item has an equal item in newItemQueue, so the IndexOf
            ' lookup below always finds one.
            TunerActionQueue.ItemQueue.RemoveAll(Function(p1 As OBLETRA.TunerConfig.Tuner) Not newItemQueue.Contains(p1))
            Dim invalidItems As IList(Of OBLETRA.TunerConfig.Tuner) = TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsValidSBEProfile)
            If Not IsNothing(invalidItems) Then
                For Each inv As OBLETRA.TunerConfig.Tuner In invalidItems
                    inv.SBEProfile = String.Empty
                Next
            End If

            Dim localItem As TunerConfig.Tuner = Nothing
            ' List.FindAll returns an empty list rather than Nothing, so with no unfinished items
            ' the loop simply runs zero times and localItem stays Nothing.
            Dim lviItems As IList(Of OBLETRA.TunerConfig.Tuner) = TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) Not p1.IsTunerCapturingDoneExceptDeleted)

            If Not IsNothing(lviItems) Then
                'if fails to find any item then the above items in lvi is reverted.
                For Each lvitem In lviItems
                    ' The incoming copy is the one processed, so its status replaces the local one
                    ' when CheckAndAddAItemToQueue finds the item already queued.
                    Dim itemToProcess = newItemQueue.Item(newItemQueue.IndexOf(lvitem))
                    If itemToProcess.Status <> lvitem.Status Then
                        localItem = itemToProcess
                        Exit For 'found it.
                    End If
                Next
            Else
                Log("All local items are done.")
            End If

            If Not IsNothing(localItem) Then
                If CheckAndAddAItemToQueue(localItem) Then
                    TunerActionQueue.Sort(New DVRTunerScheduleStartTimeComparer)
                    SaveFile()
                End If
            Else
                Log("Foud no itemToProcess!")
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' The whole queue is written as one document, tagged with the owner. Callers default to the
    ''' human-user owner, and OnActionItemDisposed passes DVR_SERVICE.
    ''' </summary>
    Protected Overridable Sub SaveFile(Optional ByVal owner As OBLETRA.DVR_STAKEHOLDER = DVR_STAKEHOLDER.DVR_HUMAN_USER)
        SyncLock _syncLockObj
            CV247Utility.Instance.WriteXmlDVRTunerAction(TunerActionQueue, owner, TunerFriendlyID)
        End SyncLock

    End Sub


#Region "log"
    ''' <summary>
    ''' Throws ArgumentNullException with the given parameter name; used to check values before the
    ''' queue touches them.
    ''' </summary>
    Protected Sub AssertNotNull(ByVal obj As Object, ByVal name As String)
        If obj Is Nothing Then
            Throw New ArgumentNullException(name)
        End If

    End Sub

    ''' <summary>
    ''' All log helpers prefix the message with the tuner tag, for example "[T2] ", so lines from
    ''' several tuner queues can be told apart.
    ''' </summary>
    Protected Overridable Sub LogException(ByVal ex As Exception)
        CaptureAndConvert.Utilities.Logger.Log("[T" & TunerFriendlyID.ToString & "] " & ex.ToString)
    End Sub

    Protected Overridable Sub LnLog(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.LnLog("[T" & TunerFriendlyID.ToString & "] " & msg)
    End Sub

    ''' <summary> N.B.: overload in ActionQueueWinUI
    ''' </summary>
    Protected Overridable Sub Log(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.Log("[T" & TunerFriendlyID.ToString & "] " & msg)
    End Sub

    Protected Overridable Sub LogLn(ByVal msg As String)
        CaptureAndConvert.Utilities.Logger.LogLn("[T" & TunerFriendlyID.ToString & "] " & msg)
    End Sub
#End Region


    Public Sub CopyTo(ByVal array As OBLETRA.TunerConfig.Tuner(), ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of OBLETRA.TunerConfig.Tuner).CopyTo
        TunerActionQueue.ItemQueue.CopyTo(array, arrayIndex)
    End Sub

    ''' <summary>
    ''' Return number of elements in the collection.
    ''' </summary>
    ''' <value>The number of elements in the collection.</value>
    Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of OBLETRA.TunerConfig.Tuner).Count
        Get
            Return TunerActionQueue.ItemQueue.Count
        End Get
    End Property

    ''' <summary>
    ''' Non-generic enumerator over the live item list; changing the queue while enumerating makes
    ''' List's enumerator throw.
    ''' </summary>
    Public Shadows Function GetEnumerator1() As System.Collections.IEnumerator
        Return TunerActionQueue.ItemQueue.GetEnumerator()
    End Function

    Private Function GetEnumerator2() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator1()
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of OBLETRA.TunerConfig.Tuner) Implements System.Collections.Generic.IEnumerable(Of OBLETRA.TunerConfig.Tuner).GetEnumerator
        Return TunerActionQueue.ItemQueue.GetEnumerator()
    End Function

    ''' <summary>
    ''' Returns True when the item starts within 10 seconds or has already started. Otherwise it
    ''' returns False only if the first queued item starting more than 5 seconds from now is a
    ''' different object and tunerFriendlyID matches this queue. In the sorted queue, an item due in
    ''' 30s loses to one due in 20s. The 20s item itself returns True, since Find picks it and it is
    ''' the same object.
    ''' </summary>
    Public Function IsScheduleItemMostRecent(ByVal scheduledItem As OBLETRA.TunerConfig.Tuner, ByVal tunerFriendlyID As System.Byte) As Boolean
        'if scheduleItem runs in 10 seconds, this function should return yes. Hence the scheduleItem in TunerWorker will back-down, until it is started.
        If New TimeSpan(scheduledItem.StartTimeValue.Ticks - Now.Ticks).TotalSeconds <= 10 Then Return True 'or a waiting item is expired waiting. it is closed to be started or expired.

        'if scheduleItem is the most recent item(comming sooner), it has to have this same tuner.
        Dim nextItem As TunerConfig.Tuner = TunerActionQueue.Find(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.StartTimeValue > Now.AddSeconds(5))

        If Not (IsNothing(nextItem)) AndAlso TunerActionQueue.TunerFriendlyID = tunerFriendlyID AndAlso nextItem IsNot scheduledItem Then
            'no other items (most recent in the queue) can run at this time and time-slot.
            Log("Found a more recent item: " & nextItem.ToString & " on T" & tunerFriendlyID.ToString)

            Return False
        End If

        Log("No next item!")
        Return True
    End Function


    Public Function GetActionItem(ByVal outputFileName As String) As OBLETRA.TunerConfig.Tuner

        ' Matches OutputFile exactly and case-sensitively, and returns the first match in queue
        ' order, or Nothing.
        Dim lviItem As TunerConfig.Tuner = TunerActionQueue.Find(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.OutputFile.Equals(outputFileName))

        Return lviItem
    End Function

    ''' <summary>
    ''' Returns the last item, in queue order, that is neither a scheduled nor an immediate
    ''' scheduled capture, or Nothing if there is none.
    ''' </summary>
    Public Function GetLastScheduledActionItem() As TunerConfig.Tuner
        Dim lstItem As TunerConfig.Tuner = Nothing

        Dim allItems As IList(Of OBLETRA.TunerConfig.Tuner) = TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.Action <> OBLETRA.TunerActions.START_CAPTURE_SCHEDULE AndAlso p1.Action <> OBLETRA.TunerActions.START_CAPTURE_SCHEDULE_NOW)
        If Not IsNothing(allItems) AndAlso allItems.Count > 0 Then
            lstItem = allItems.Last()
        End If

        Return lstItem
    End Function

    ''' <summary>
    ''' Non-schedule items that have a valid output file. The result is a new list, so changing it
    ''' does not change the queue.
    ''' </summary>
    Public Function GetCapturedItems() As System.Collections.Generic.IList(Of OBLETRA.TunerConfig.Tuner)
        Dim items As IList(Of OBLETRA.TunerConfig.Tuner) = Me.TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.Action <> OBLETRA.TunerActions.START_CAPTURE_SCHEDULE AndAlso p1.IsValidOutputFile())

        Return items
    End Function

    ''' <summary>
    ''' Returns the first schedule-start item that starts soon or has just started, in queue order,
    ''' or Nothing.
    ''' </summary>
    Public Function GetScheduleItemsAlpha() As TunerConfig.Tuner
        Dim schItem As TunerConfig.Tuner = Nothing

        Dim allItems As IList(Of OBLETRA.TunerConfig.Tuner) = TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsTunerAction_START_CAPTURE_SCHEDULE AndAlso (p1.IsTunerScheduleCapturingStartSoon() OrElse p1.IsTunerScheduleCapturingJustStarted()))
        If Not IsNothing(allItems) AndAlso allItems.Count > 0 Then
            schItem = allItems.First
        End If

        Return schItem

    End Function

    ''' <summary>
    ''' Like GetScheduleItemsAlpha, but only items that have not started yet count.
    ''' </summary>
    Public Function GetScheduleItems_CommingSoon() As TunerConfig.Tuner
        Dim schItem As TunerConfig.Tuner = Nothing

        Dim allItems As IList(Of OBLETRA.TunerConfig.Tuner) = TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsTunerAction_START_CAPTURE_SCHEDULE AndAlso p1.IsTunerScheduleCapturingStartSoon())
        If Not IsNothing(allItems) AndAlso allItems.Count > 0 Then
            schItem = allItems.First
        End If
        Return schItem
    End Function

    ''' <summary>
    ''' Compares each start time with the current time, so an item that started a moment ago is
    ''' skipped.
    ''' </summary>
    Public Function GetNextScheduleItem() As OBLETRA.TunerConfig.Tuner
        Dim itemNext As TunerConfig.Tuner = Nothing

        Dim allItems As List(Of TunerConfig.Tuner) = TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsTunerAction_START_CAPTURE_SCHEDULE AndAlso Now < p1.StartTimeValue)

        If Not (IsNothing(allItems)) AndAlso allItems.Count > 0 Then
            itemNext = allItems.First
        End If

        Return itemNext
    End Function

    ''' <summary>
    ''' Includes schedule items that have not expired yet, plus any item whose schedule capture has
    ''' started, whatever its action.
    ''' </summary>
    Public Function GetScheduledItems() As System.Collections.Generic.IList(Of OBLETRA.TunerConfig.Tuner)
        Return Me.TunerActionQueue.ItemQueue.FindAll(Function(p1 As OBLETRA.TunerConfig.Tuner) (p1.IsTunerAction_START_CAPTURE_SCHEDULE AndAlso Not p1.IsScheduleStartTimeExpired) OrElse p1.IsTunerScheduleCapturingStarted)

    End Function

    ''' <summary>
    ''' Returns the first item with a valid SBE profile; SyncAndUpdateQueueByTuner blanks these
    ''' profiles, so this can be Nothing right after a sync.
    ''' </summary>
    Public Function GetItemWithValidSBEProfile() As TunerConfig.Tuner
        Dim lviItem As TunerConfig.Tuner = Me.TunerActionQueue.ItemQueue.Find(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsValidSBEProfile)

        If IsNothing(lviItem) Then
            'It is possible. After the current item is removed, it is possible the first item has not arrived.
            Log("Found no items with valid SBE profile!")
        End If
        Return lviItem
    End Function

    Public Function GetManualCapturingItem() As TunerConfig.Tuner
        Return Me.TunerActionQueue.ItemQueue.Find(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsTunerManualCapturingStarted)
    End Function

    Public Function GetScheduleCapturingItem() As TunerConfig.Tuner
        Return Me.TunerActionQueue.ItemQueue.Find(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsTunerScheduleCapturingInitialised OrElse p1.IsTunerScheduleCapturingStarted())
    End Function

    Public Function GetDVBTScanItem() As OBLETRA.TunerConfig.Tuner
        Return Me.TunerActionQueue.ItemQueue.Find(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.IsScanDVBTIntheMiddle)

    End Function

    ''' <summary>
    ''' Returns the stored instance equal to the argument. If no stored item matches, IndexOf gives
    ''' -1 and the list indexer throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Function GetUpdatedTunerActionItem(ByVal lviTunerItem As TunerConfig.Tuner) As TunerConfig.Tuner

        Return TunerActionQueue.ItemQueue(TunerActionQueue.ItemQueue.IndexOf(lviTunerItem))
    End Function

    ''' <summary>
    ''' Returns False for Nothing or when no equal item is queued; the file is saved only after an
    ''' actual removal.
    ''' </summary>
    Public Function RemoveActionItem(ByVal itemToRemove As TunerConfig.Tuner) As Boolean
        LnLog("RemoveActionItem...")

        If IsNothing(itemToRemove) Then
            Return False
        End If
        Dim success As Boolean = Remove(itemToRemove)

        If success Then
            SaveFile()
        End If

        Return success
    End Function


    ''' <summary>
    ''' Sets the stored copy's status, not the argument's. An item that isn't queued makes the
    ''' indexer throw; the Catch logs this and the method returns False without saving.
    ''' </summary>
    Public Function UpdateActionItem(ByVal itemToUpdate As OBLETRA.TunerConfig.Tuner, ByVal newStatus As TunerWorkStates) As Boolean
        Try
            LnLog("UpdateActionItem...")
            If IsNothing(itemToUpdate) Then
                Return False
            End If

            Dim index As Integer = TunerActionQueue.ItemQueue.IndexOf(itemToUpdate)
            TunerActionQueue.ItemQueue(index).Status = newStatus
            SaveFile()

            Return True
        Catch ex As Exception
            LogException(ex)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Or evaluates both sides, so Remove runs for every item even after one succeeds, and the file
    ''' is saved once if any was removed.
    ''' </summary>
    Public Function RemoveActionItems(ByVal itemsToRemove As IList(Of OBLETRA.TunerConfig.Tuner)) As Boolean
        LnLog("RemoveActionItems...")

        If IsNothing(itemsToRemove) Then
            Return False
        End If
        Dim success As Boolean = False

        For Each item As OBLETRA.TunerConfig.Tuner In itemsToRemove
            success = success Or Remove(item)
        Next

        If success Then
            SaveFile()
        End If

        Return success

    End Function

    Public Sub UpdateVideoTitle(ByVal outputFileName As String, ByVal newTitle As String)
        ' Only the first item with this output file name is retitled and saved; a name with no
        ' match changes nothing.
        Dim lviItem As TunerConfig.Tuner = TunerActionQueue.Find(Function(p1 As OBLETRA.TunerConfig.Tuner) p1.OutputFile.Equals(outputFileName))
        If Not (IsNothing(lviItem)) Then
            lviItem.Title = newTitle
            SaveFile()
        End If
    End Sub

    Public Function IsTunerSupportExternalInput() As Boolean
        Return DirectShowUtils.Instance.TunerSupportExternalInput(GetTunerName)
    End Function

    Public Function GetTunerDisplayName() As String
        ' Enum.Parse throws ArgumentException if the display name is not a CV_TUNER member name.
        Return DirectShowUtils.Instance.GetTunerDisplayName([Enum].Parse(GetType(CV_TUNER), TunerDisplayName))
    End Function

    Public Function GetTunerName() As CV_TUNER
        Return [Enum].Parse(GetType(CV_TUNER), TunerDisplayName)
    End Function

#Region "IDisposable"

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Private disposedValue As Boolean ' To detect redundant calls



    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disposing unhooks the record control and empties this tuner's slot, so the next Instance
        ' call builds and hooks a fresh queue.
        LnLog("ActionQueue.Disposing... " + disposedValue.ToString)
        If Not disposedValue Then
            If disposing Then
                CDVRRecordControl.Instance(TunerFriendlyID).SetActionQueueEvents(TunerFriendlyID, False)
                ' A slot that is already empty is left alone, so a second Dispose call does not
                ' fail here.
                If Not IsNothing(_instance) AndAlso Not IsNothing(ActionQueue._instance(TunerFriendlyID - 1)) Then
                    ActionQueue._instance(TunerFriendlyID - 1) = Nothing
                    LnLog(String.Format("ActionQueue.Instance[{0}] is removed. ", TunerFriendlyID.ToString))
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic added this code to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region


    ''' <summary>
    ''' Appends without ID assignment, sorting, saving or events; CheckAndAddAItemToQueue does those
    ''' around its own call.
    ''' </summary>
    Public Sub Add(ByVal item As OBLETRA.TunerConfig.Tuner) Implements System.Collections.Generic.ICollection(Of OBLETRA.TunerConfig.Tuner).Add
        TunerActionQueue.ItemQueue.Add(item)
    End Sub

    ''' <summary>
    ''' Empties the in-memory list only; the saved file changes at the next SaveFile.
    ''' </summary>
    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of OBLETRA.TunerConfig.Tuner).Clear
        TunerActionQueue.ItemQueue.Clear()
    End Sub

    Public Function Contains(ByVal item As OBLETRA.TunerConfig.Tuner) As Boolean Implements System.Collections.Generic.ICollection(Of OBLETRA.TunerConfig.Tuner).Contains
        Return TunerActionQueue.ItemQueue.Contains(item)
    End Function


    ''' <summary>
    ''' Uses the Tuner type's equality and removes only the first match; nothing is saved here.
    ''' </summary>
    Public Function Remove(ByVal item As OBLETRA.TunerConfig.Tuner) As Boolean Implements System.Collections.Generic.ICollection(Of OBLETRA.TunerConfig.Tuner).Remove
        Return TunerActionQueue.ItemQueue.Remove(item)
    End Function

End Class
