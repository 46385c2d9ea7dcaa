' Drives a subtitle caption from a player's playback position. A thread-pool wait fires every 61
' milliseconds, and each elapsed tick finds the subtitle row covering the current position, writes
' its text into the shared event-args object and sets SignalHandle. The player and subtitle set
' are attached through properties, StartMonitoring begins ticking, and StopMonitoring or Dispose
' ends it. A named mutex keeps a tick from running while the player or data is being swapped, and
' a remembered row index lets each tick resume its search where the last one stopped.
Imports System.ComponentModel
Imports Microsoft.VisualBasic

Imports System
Imports System.Threading

Imports ElvaRia.Components.CommonFolder
Imports ElvaRia.Base

Imports ElvaRiaPackageUtil

Friend Class SubtitlePreviewController
    Inherits CvController
    Implements ICvPlayerController

    ''' <summary>
    ''' Serves both as the tick period in milliseconds and as the longest a tick waits for the
    ''' mutex, so a tick that cannot lock within one period is skipped rather than delayed.
    ''' </summary>
    Private Const DEFAULT_SUBTITLE_UPDATE_INTERVAL As Long = 61

    ''' <summary>
    ''' Index of the last row examined, where -1 means none. It persists between ticks, so steady
    ''' playback usually reaches the right row within a step or two.
    ''' </summary>
    Private intCntDrIndex As Integer
    Private cntDsSubtitle As CvSubtitleSet
    Private cntProgState As Object
    Private cntPlayer As PlayerControl.CvPlayer
    Private cntProgRegWaitHandle As RegisteredWaitHandle
    Private cntProgSignalHandle As AutoResetEvent

    Private cntState As CvEventArgs
    Private mutProcess As Mutex


#Region " Public Properties "

    ''' <summary>
    ''' Returns the same object whose Message each tick overwrites, so readers see the latest
    ''' caption.
    ''' </summary>
    Friend ReadOnly Property State() As CvEventArgs
        Get
            Return cntState
        End Get
    End Property

    Friend Property MainPlayer() As PlayerControl.CvPlayer Implements ICvPlayerController.MainPlayer
        Get
            Return cntPlayer
        End Get
        Set(value As PlayerControl.CvPlayer)
            ConnectToPlayer(value)
        End Set
    End Property


    ''' <summary>
    ''' The setter takes the mutex, so new data never replaces the set partway through a tick's
    ''' search. The getter reads without the lock.
    ''' </summary>
    Friend Property Data() As CvSubtitleSet
        Get
            Return cntDsSubtitle
        End Get
        Set(value As CvSubtitleSet)
            mutProcess.WaitOne()
            cntDsSubtitle = value
            mutProcess.ReleaseMutex()
        End Set
    End Property


#End Region

    Friend Sub New()

        Me.intCntDrIndex = -1
        Me.cntPlayer = Nothing

        Me.cntDsSubtitle = Nothing

        Me.cntProgState = New Object()
        Me.cntProgRegWaitHandle = Nothing
        Me.cntProgSignalHandle = New AutoResetEvent(False)

        Me.cntState = New CvEventArgs()


        ' The mutex is named after the runtime type, so every instance with that type name locks
        ' the same system mutex.
        Me.mutProcess = New Mutex(False, MyBase.GetType().Name)
    End Sub

    Public Overrides Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Unregistering first blocks until any running tick ends, so no callback can touch the signal
    ''' handle or the mutex after they are closed here. The mutex is closed last because
    ''' DisconnectFromPlayer still takes it.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)

        UnregisterMonitorWait()

        If Me.cntProgSignalHandle IsNot Nothing Then
            Me.cntProgSignalHandle.Close()
        End If

        Me.cntDsSubtitle = Nothing

        DisconnectFromPlayer()

        If Me.mutProcess IsNot Nothing Then
            Me.mutProcess.Close()
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Unregistering before registering means repeated calls leave at most one periodic wait
    ''' active. Failures are logged rather than thrown.
    ''' </summary>
    Friend Sub StartMonitoring()
        Try
            UnregisterMonitorWait()
            RegisterMonitorWait()
        Catch theError As System.Threading.ThreadAbortException
            Throw theError
        Catch theError As Exception
            CvLog.RecordMessage(theError,
            "Error occurred while starting monitoring.",
            "{9DC8C171-378C-4f81-9FC9-72AF7FD2E717}")
        End Try
    End Sub

    Friend Sub StopMonitoring()
        Try
            UnregisterMonitorWait()
        Catch theError As System.Threading.ThreadAbortException
            Throw theError
        Catch theError As Exception
            CvLog.RecordMessage(theError,
            "Error occurred while stopping monitoring.",
            "{CD365723-2BBF-4e31-81AA-D4220A96AAFE}")
        End Try
    End Sub

    Private Sub ConnectToPlayer(lpCntPlayer As PlayerControl.CvPlayer) Implements ICvPlayerController.ConnectToPlayer
        Me.mutProcess.WaitOne()

        Me.cntPlayer = lpCntPlayer

        Me.mutProcess.ReleaseMutex()
    End Sub

    Private Sub DisconnectFromPlayer() Implements ICvPlayerController.DisconnectFromPlayer
        Me.mutProcess.WaitOne()

        Me.cntPlayer = Nothing

        Me.mutProcess.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Because executeOnlyOnce is False, the callback recurs every interval until it is
    ''' unregistered. Setting the signal handle produces a non-timeout call instead, which the
    ''' callback ignores.
    ''' </summary>
    Private Sub RegisterMonitorWait()

        Try
            Me.cntProgRegWaitHandle = ThreadPool.RegisterWaitForSingleObject(
            Me.cntProgSignalHandle,
            AddressOf WaitForMonitorCallbackOrTimeout,
            Me.cntProgState,
            DEFAULT_SUBTITLE_UPDATE_INTERVAL,
            False)
        Catch theError As System.Threading.ThreadAbortException
            Throw theError
        Catch theError As Exception
            CvLog.RecordMessage(theError,
            "Error occurred while registering monitor wait.",
            "{A090E9EC-8ED0-4d60-96EB-BE288A605F05}")
        End Try
    End Sub

    Private Sub UnregisterMonitorWait()
        Try
            If Me.cntProgRegWaitHandle IsNot Nothing Then
                ' Waits for a running callback to finish before the handles it uses are closed.
                Dim hdlUnregistered As New ManualResetEvent(False)
                If Me.cntProgRegWaitHandle.Unregister(hdlUnregistered) Then hdlUnregistered.WaitOne()
                hdlUnregistered.Close()
            End If
        Catch theError As System.Threading.ThreadAbortException
            Throw theError
        Catch theError As Exception
            CvLog.RecordMessage(theError,
            "Error occurred while unregistering monitor wait.",
            "{BC1714B7-5812-458a-ABE0-A5880ED6A929}")
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the remembered index to the current rows. No data or no rows gives -1, a negative
    ''' index becomes 0, and an index past the end becomes the last row; for example, 7 with 5 rows
    ''' becomes 4.
    ''' </summary>
    Private Sub ValidateCurrentRowIndex()
        Try
            If Me.cntDsSubtitle Is Nothing Then
                Me.intCntDrIndex = -1
            ElseIf Me.cntDsSubtitle.CvSubtitleItem.Rows.Count = 0 Then
                Me.intCntDrIndex = -1
            ElseIf Me.intCntDrIndex < 0 Then
                Me.intCntDrIndex = 0
            ElseIf Me.cntDsSubtitle.CvSubtitleItem.Rows.Count <= Me.intCntDrIndex Then
                Me.intCntDrIndex = Me.cntDsSubtitle.CvSubtitleItem.Rows.Count - 1
            End If
        Catch theError As System.Threading.ThreadAbortException
            Throw theError
        Catch theError As Exception
            CvLog.RecordMessage(theError,
            "Error occurred while updating current row index.",
            "{E4A7CDA6-A652-44c5-A69C-00C928A2BF80}")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Starting from the remembered row, it steps backward while rows
    ''' start after the position and forward while rows ended before it. It stops when it finds a
    ''' covering row, when it has moved in both directions, or when it runs off either end; the last
    ''' two cases clear the caption.
    ''' </summary>
    Private Sub WaitForMonitorCallbackOrTimeout(lpState As Object,
                                                blIsTimeout As Boolean)
        Dim llgCntPosition As Long = -1

        Try
            If Me.cntPlayer Is Nothing Or Me.cntDsSubtitle Is Nothing Then
                Exit Try
            End If

            ' Only elapsed intervals update the caption.
            If blIsTimeout = False Then
                Exit Try
            End If

            If Me.mutProcess.WaitOne(DEFAULT_SUBTITLE_UPDATE_INTERVAL, False) = False Then
                Exit Try
            End If

            ' Every Exit Try inside this block still passes through the Finally, so the mutex
            ' acquired above is released.
            Try
                ' Checked again under the mutex, since the player or data may have been dropped
                ' since the check above. Rewinding or fast-forwarding leaves the current text shown.
                If Me.cntPlayer Is Nothing Or Me.cntDsSubtitle Is Nothing Then
                    Exit Try
                ElseIf Me.cntPlayer.State = PlayerControl.CvPlayer.PlayerState.Rewinding Then
                    Exit Try
                ElseIf Me.cntPlayer.State = PlayerControl.CvPlayer.PlayerState.FastForwarding Then
                    Exit Try
                End If

                Dim blIsDisplayed As Boolean = False
                Dim blIsSearchBefore As Boolean = False
                Dim blIsSearchAfter As Boolean = False

                ValidateCurrentRowIndex()
                ' The position is compared directly against each row's StartTime and EndTime.
                llgCntPosition = Me.cntPlayer.CurrentPositionIn100NanoSec

                Do While Me.intCntDrIndex >= 0 And Me.intCntDrIndex < Me.cntDsSubtitle.CvSubtitleItem.Rows.Count
                    Dim drSub As CvSubtitleSet.CvSubtitleItemRow = Nothing

                    Try
                        drSub = CType(Me.cntDsSubtitle.CvSubtitleItem.Rows(Me.intCntDrIndex), CvSubtitleSet.CvSubtitleItemRow)

                        ' A deleted row is skipped in the current search direction, which is
                        ' backward only after a later-starting row has been seen.
                        If drSub.RowState = DataRowState.Deleted Then
                            If blIsSearchAfter Then
                                Me.intCntDrIndex -= 1
                            ElseIf blIsSearchBefore Then
                                Me.intCntDrIndex += 1
                            Else
                                Me.intCntDrIndex += 1
                            End If
                        ElseIf drSub.StartTime <= llgCntPosition And drSub.EndTime >= llgCntPosition Then
                            Me.cntState.Message = drSub.Content
                            Me.SignalHandle.Set()
                            blIsDisplayed = True
                        ElseIf drSub.StartTime > llgCntPosition Then
                            blIsSearchAfter = True
                            Me.intCntDrIndex -= 1
                        ElseIf drSub.EndTime < llgCntPosition Then
                            blIsSearchBefore = True
                            Me.intCntDrIndex += 1
                        End If

                        ' Having moved both ways means the position falls between two rows. With
                        ' rows 0–10 and 20–30, position 15 and index 1: row 1 starts after 15, so
                        ' the index drops to 0; row 0 ends before 15, so it rises back to 1, and
                        ' the caption is cleared.
                        If blIsSearchBefore And blIsSearchAfter Then
                            Me.cntState.Message = String.Empty
                            Me.SignalHandle.Set()
                            blIsDisplayed = True
                        End If

                        If blIsDisplayed Then Exit Do

                    Catch theError As System.Threading.ThreadAbortException
                        Throw theError
                    Catch theError As System.Data.DeletedRowInaccessibleException
                        ' Reading a deleted row's values throws, and AcceptChanges removes the
                        ' deleted rows. The loop then retries the same index against the shortened
                        ' table.
                        Me.cntDsSubtitle.CvSubtitleItem.AcceptChanges()
                    Catch theError As Exception
                        Throw theError
                    End Try
                Loop

                ' Reached when the index leaves the table, for example when the position lies
                ' before the first row or after the last, so the caption is cleared.
                If blIsDisplayed = False Then
                    Me.cntState.Message = String.Empty
                    Me.SignalHandle.Set()
                End If
            Catch theError As System.Threading.ThreadAbortException
                Throw theError
            Catch theError As Exception
                CvLog.RecordMessage(theError,
                "Error occurred while handling monitor timeout event.",
                "{5C4467DD-5DD6-4694-A35E-F8CC2241878C}")
            Finally
                Me.mutProcess.ReleaseMutex()
            End Try

        Catch theError As System.Threading.ThreadAbortException
            Throw theError
        Catch theError As Exception
            CvLog.RecordMessage(theError,
            "Error occurred while handling monitor callback or time out event.",
            "{33B6C663-C1CE-487b-93CA-2D22DA10B34A}")
        End Try
    End Sub

End Class
