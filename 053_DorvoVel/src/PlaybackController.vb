' Written for the build (the project's PlaybackController was missing): plays one selected
' section. A thread-pool wait ticks while monitoring; when the player passes the section end it
' either asks for a seek back to the start (repeat) or raises FinishSectionPlayback and stops.
Imports System.Threading
Imports ElvaRiaPackageUtil

Friend Class PlaybackController
    Inherits CvController
    Implements ICvPlayerController

    Private Const DEFAULT_MONITOR_INTERVAL As Integer = 61

    Private cntPlayer As PlayerControl.CvPlayer
    Private cntProgSignalHandle As AutoResetEvent
    Private cntProgRegWaitHandle As RegisteredWaitHandle
    Private cntLock As New Object()

    Friend Event RequestPlayerCurrentPositionUpdate(ByVal sender As Object, ByVal value As Object)
    Friend Event RequestPlayerStateUpdate(ByVal sender As Object, ByVal value As Object)
    Friend Event FinishSectionPlayback(ByVal sender As Object, ByVal e As CvEventArgs)

    Friend Property AutoRestartMonitor As Boolean
    Friend Property RepeatSelectedSection As Boolean
    Friend Property SelectedSectionStart As Long = -1
    Friend Property SelectedSectionLength As Long
    ' Set on every player state change; the next tick then stops monitoring.
    Friend Property PauseMonitoring As Boolean

    Friend Sub New()
        Me.cntProgSignalHandle = New AutoResetEvent(False)
    End Sub

    Friend Property MainPlayer() As PlayerControl.CvPlayer Implements ICvPlayerController.MainPlayer
        Get
            Return cntPlayer
        End Get
        Set(value As PlayerControl.CvPlayer)
            ConnectToPlayer(value)
        End Set
    End Property

    Private Sub ConnectToPlayer(lpCntPlayer As PlayerControl.CvPlayer) Implements ICvPlayerController.ConnectToPlayer
        Me.cntPlayer = lpCntPlayer
    End Sub

    Private Sub DisconnectFromPlayer() Implements ICvPlayerController.DisconnectFromPlayer
        Me.cntPlayer = Nothing
    End Sub

    Friend Sub StartMonitoring()
        Try
            StopMonitoring()
            Me.PauseMonitoring = False
            Me.cntProgRegWaitHandle = ThreadPool.RegisterWaitForSingleObject(Me.cntProgSignalHandle,
                AddressOf WaitForMonitorCallbackOrTimeout, Nothing, DEFAULT_MONITOR_INTERVAL, False)
        Catch theError As ThreadAbortException
            Throw theError
        Catch theError As Exception
            CvLog.RecordMessage(theError, "Error occurred while starting playback monitoring.", "{0B1E5A52-3C0A-4C64-9B55-53C1E0A1D053}")
        End Try
    End Sub

    Friend Sub StopMonitoring()
        SyncLock cntLock
            If Me.cntProgRegWaitHandle IsNot Nothing Then
                Me.cntProgRegWaitHandle.Unregister(Nothing)
                Me.cntProgRegWaitHandle = Nothing
            End If
        End SyncLock
    End Sub

    Private Sub WaitForMonitorCallbackOrTimeout(lpState As Object, blIsTimeout As Boolean)
        Try
            Dim lvPlayer As PlayerControl.CvPlayer = Me.cntPlayer
            If lvPlayer Is Nothing OrElse Me.SelectedSectionStart < 0 OrElse Me.SelectedSectionLength <= 0 Then Exit Try

            If Me.PauseMonitoring Then
                ' A state change by the user ends the section playback unless the monitor restarts itself
                ' when the player plays again.
                If Not Me.AutoRestartMonitor OrElse lvPlayer.State <> PlayerControl.CvPlayer.PlayerState.Playing Then Exit Try
                Me.PauseMonitoring = False
            End If

            If lvPlayer.State <> PlayerControl.CvPlayer.PlayerState.Playing Then Exit Try

            If lvPlayer.CurrentPositionIn100NanoSec >= Me.SelectedSectionStart + Me.SelectedSectionLength Then
                If Me.RepeatSelectedSection Then
                    RaiseEvent RequestPlayerCurrentPositionUpdate(Me, Me.SelectedSectionStart)
                Else
                    StopMonitoring()
                    RaiseEvent RequestPlayerStateUpdate(Me, CInt(PlayerControl.CvPlayer.PlayerState.Paused))
                    RaiseEvent FinishSectionPlayback(Me, New CvEventArgs())
                End If
            End If
        Catch theError As ThreadAbortException
            Throw theError
        Catch theError As Exception
            CvLog.RecordMessage(theError, "Error occurred while monitoring section playback.", "{6F0C2D11-8E7B-4C1A-A2E3-4D5B053C0A11}")
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        StopMonitoring()
        If Me.cntProgSignalHandle IsNot Nothing Then Me.cntProgSignalHandle.Close()
        Me.cntPlayer = Nothing
        MyBase.Dispose(disposing)
    End Sub
End Class
