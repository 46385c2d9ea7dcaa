' Wraps one scheduled callback on its own ScheduleTimer, either a one-off event or a daily repeat
' at a time of day. An AddScheduledJobToTimer* call stores the handler and its arguments in
' StartDelegate, then calls UpdateStartTime. That call replaces the whole timer with a new one
' holding a single job, and the job runs only after StartTimer. Wrappers sort and compare by start
' time, and Dispose stops and frees the timer.
Imports Schedule

Public Class ScheduleEventWrapper
    Implements IComparable(Of ScheduleEventWrapper)
    Implements IDisposable

    Private _tunerFriendlyID As Integer
    Private _startTime As DateTime
    Private _startTimerJob As TimerJob
    Private _startScheduleItem As IScheduledItem
    Private StartDelegate As DelegateMethodCall

    Private Property ScheduledTimer() As ScheduleTimer
    Private Property ScheduledTimerType() As ScheduleTimerType


    Public ReadOnly Property StartTimerJob() As TimerJob
        Get
            Return _startTimerJob
        End Get
    End Property

    Public ReadOnly Property TunerFriendlyID() As Integer
        Get
            Return _tunerFriendlyID
        End Get
    End Property

    Public ReadOnly Property StartTime() As Date
        Get
            Return _startTime
        End Get
    End Property

    ''' <summary>
    ''' Records the tuner and time but builds no timer. Nothing fires until an
    ''' AddScheduledJobToTimer* call and StartTimer.
    ''' </summary>
    Public Sub New(tunerFriendlyID As Integer, startTime As DateTime, scheduleType As ScheduleTimerType)
        _tunerFriendlyID = tunerFriendlyID
        _startTime = startTime
        Me.ScheduledTimerType = scheduleType
    End Sub

    ''' <summary>
    ''' The tuner ID stays 0 and the start time stays at its default until UpdateStartTime sets the
    ''' time.
    ''' </summary>
    Public Sub New(scheduleType As ScheduleTimerType)
        Me.ScheduledTimerType = scheduleType
    End Sub

    ''' <summary>
    ''' A single-event wrapper, the kind the DVR work thread keeps for its start and stop.
    ''' </summary>
    Public Sub New()
        Me.New(ScheduleTimerType.SingleEvent)
    End Sub

    Public Sub AddScheduledJobToTimer(ByRef handler As RecordEvent, newStartTime As DateTime, recEventType As RecordingEvents)
        ' A Nothing handler leaves the existing delegate and timer untouched.
        If Not IsNothing(handler) Then
            StartDelegate = New DelegateMethodCall(handler, recEventType)
            UpdateStartTime(newStartTime)
        End If
    End Sub


    Public Sub AddScheduledJobToTimerEPG(ByRef handler As EPGEndEvent, newStartTime As DateTime, epgData As CaptureAndConvert.Graphs.EPG, scheduleRecordingStopTime As Date, forceToReport As Boolean)
        If Not IsNothing(handler) Then
            StartDelegate = New DelegateMethodCall(handler, epgData, scheduleRecordingStopTime, forceToReport)
            UpdateStartTime(newStartTime)
        End If
    End Sub

    Public Sub AddScheduledJobToTimerEPGRequeue(ByRef handler As EPGResendEvent, newStartTime As DateTime, epgData As OBLETRA.Utility.XmlEPGRequeue.QItem)
        If Not IsNothing(handler) Then
            StartDelegate = New DelegateMethodCall(handler, epgData)
            UpdateStartTime(newStartTime)
        End If
    End Sub

    Public Sub AddScheduledJobToTimerServiceStatus(ByRef handler As Cloud247ServicesStatusEvent, newStartTime As DateTime)
        If Not IsNothing(handler) Then
            StartDelegate = New DelegateMethodCall(handler)
            UpdateStartTime(newStartTime)
        End If
    End Sub


    ''' <summary>
    ''' Orders by start time alone. A Nothing argument throws ArgumentException instead of sorting
    ''' first.
    ''' </summary>
    Public Function CompareTo(other As ScheduleEventWrapper) As Integer Implements IComparable(Of ScheduleEventWrapper).CompareTo
        If other Is Nothing Then Throw New ArgumentException("ScheduleEventWrapper has a null reference!")

        Return _startTime.CompareTo(other._startTime)
    End Function

    ''' <summary>
    ''' Two wrappers with the same start time are equal, even for different tuners or handlers.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If IsNothing(obj) OrElse Not TypeOf obj Is ScheduleEventWrapper Then Return False

        Return _startTime.Equals(CType(obj, ScheduleEventWrapper)._startTime)
    End Function


    ''' <summary>
    ''' Builds the new job, then stops and disposes the old timer and creates a fresh one holding
    ''' only this job. The new timer is not started, so a running wrapper stops firing until
    ''' StartTimer is called again.
    ''' </summary>
    Public Sub UpdateStartTime(newStartTime As DateTime)
        ClearScheduledJobs()

        CreateScheduleItem(newStartTime)

        _startTimerJob = New TimerJob(_startScheduleItem, StartDelegate)
        DisposeTimer()
        ScheduledTimer = New ScheduleTimer
        ScheduledTimer.AddJob(_startTimerJob)
    End Sub

    Public Sub StartTimer()
        If Not IsNothing(ScheduledTimer) Then ScheduledTimer.Start()
    End Sub

    Public Sub StopTimer()
        If Not IsNothing(ScheduledTimer) Then ScheduledTimer.Stop()
    End Sub

    Private Sub DisposeTimer()
        If Not IsNothing(ScheduledTimer) Then
            ScheduledTimer.Stop()
            ScheduledTimer.Dispose()
            ScheduledTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A daily schedule uses only TimeOfDay, so a start time of 06:30 on any day fires every day at
    ''' 06:30. A single event fires once at the full date and time, and any other type throws.
    ''' </summary>
    Private Sub CreateScheduleItem(startTime As DateTime)
        _startTime = startTime

        Select Case ScheduledTimerType
            Case ScheduleTimerType.SingleEvent
                _startScheduleItem = New SingleEvent(_startTime)

            Case ScheduleTimerType.MultipleEvent_Daily
                _startScheduleItem = New ScheduledTime(EventTimeBase.Daily, _startTime.TimeOfDay)

            Case Else
                Throw New Exception("Unsupported schedule type! " & ScheduledTimerType.ToString())
        End Select
    End Sub

    ''' <summary>
    ''' Errors from ClearJobs are ignored, so the callers' following DisposeTimer still runs.
    ''' </summary>
    Private Sub ClearScheduledJobs()
        If Not IsNothing(ScheduledTimer) Then
            Try
                ScheduledTimer.ClearJobs()
            Catch ex As Exception
            End Try
        End If
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Stops the timer first, then clears its jobs and disposes it. ScheduledTimer is left
        ' Nothing, so StartTimer and StopTimer then do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                ' stop and free the timer.
                StopTimer()
                ClearScheduledJobs()
                DisposeTimer()
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region

#End Region

End Class
