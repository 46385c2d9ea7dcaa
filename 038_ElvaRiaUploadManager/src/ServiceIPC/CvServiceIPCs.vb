' Five receivers built on ReceiverBase each watch one property of the service track, keyed by the
' full name of its value type, and turn that value into a typed event. All follow the same path:
' TryConnectToServer lets the base replace any earlier manager and listener, then reads the
' current value once and raises the event if there is one. After that, the base passes matching
' Changed notifications to OnTrackChanged, which raises the same event. FileStateReceiver drops a
' first value older than ten seconds, and ProcessStateListReceiver and
' ProcessingQueueStateReceiver also keep the last value they saw.
Option Strict On
Option Explicit On

Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components.IPC
Imports ElvaRia.Upload.Components.IPC.ServiceIPC

Namespace ServiceIPC

#Region " FileStateReceiver "

    ''' <summary>
    ''' Carries one ProcessState to FileStateReceived handlers; this file only raises it with a
    ''' non-Nothing value.
    ''' </summary>
    Friend Class FileStateReceivedEventArgs
        Inherits CvEventArgs

        ''' <summary>
        ''' Gets/sets the file state.
        ''' </summary>
        Public Property FileState() As ProcessState

    End Class


    ''' <summary>
    ''' Watches the ProcessState property and raises FileStateReceived for the value found at
    ''' connect time, if still fresh, and for each later change.
    ''' </summary>
    Friend Class FileStateReceiver
        Inherits ReceiverBase

        Public Event FileStateReceived As EventHandler(Of FileStateReceivedEventArgs)

#Region " Public Methods "

        ''' <summary>
        ''' Try to connect to the server.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function TryConnectToServer() As Boolean
            ' The base first closes any earlier listener and manager, so calling this again
            ' reconnects and re-reads instead of stacking handlers; True means a matching service
            ' listener was found.
            Dim result As Boolean = MyBase.TryConnectToServer()

            If result Then
                ' GetPropertyValue returns Nothing both when there is no listener and when the
                ' track holds no value under the key, so one check covers both.
                Dim fileState As ProcessState = Me.GetPropertyValue(Of ProcessState)()
                ' Only this connect-time read is checked against the expiry window; values that
                ' arrive through OnTrackChanged are passed on whatever their age.
                If Not fileState Is Nothing AndAlso Not DoesStateExpire(fileState) Then
                    OnFileStateReceived(New FileStateReceivedEventArgs() With {.FileState = fileState})
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gets the key name for the [FileState].
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetPropertyKey() As String
            ' GetPropertyValue and the base's change filter both use this string, so only changes
            ' to the ProcessState property reach OnTrackChanged.
            Return valKeyName
        End Function

        ''' <summary>
        ''' Raises the <see cref="FileStateReceived" /> event.
        ''' </summary>
        ''' <param name="e">The <see cref="FileStateReceivedEventArgs" /> instance containing the event data.</param>
        Protected Overridable Sub OnFileStateReceived(ByVal e As FileStateReceivedEventArgs)
            ' Both the connect path and the change path go through here, so an override sees every
            ' FileStateReceived before handlers do.
            RaiseEvent FileStateReceived(Me, e)
        End Sub

        Protected Overrides Sub OnTrackChanged(ByVal sender As Object, ByVal e As Tracking.TrackChangedEventArgs)
            ' A value of another type stored under the same key is ignored instead of causing a
            ' failed cast.
            If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is ProcessState Then
                Dim fileState As ProcessState = CType(e.NewValue, ProcessState)
                OnFileStateReceived(New FileStateReceivedEventArgs() With {.FileState = fileState})
            End If
        End Sub

#End Region

#Region " Declarations "
        ''' <summary>
        ''' The key is the type's full name, so renaming ProcessState or moving it to another
        ''' namespace changes which track property is read and which changes are accepted.
        ''' </summary>
        Private Shadows valKeyName As String = GetType(ProcessState).FullName
#End Region

        ''' <summary>
        ''' Turns the expiry check on for this receiver by replacing ReceiverBase's default of
        ''' TimeSpan.MinValue, which means never expire.
        ''' </summary>
        Sub New()
            ' TimeSpan(Long) counts 100-nanosecond ticks, so 100,000,000 ticks is 10 seconds: a
            ' state updated 8 seconds before the connect-time read is raised, while one updated 12
            ' seconds before is dropped.
            Me.stateExpiryTimeSpan = New TimeSpan(100000000L) '10 secs
        End Sub
    End Class

#End Region

#Region " ErrorStateReceiver "
    Friend Class ErrorStateReceivedEventArgs
        Inherits CvEventArgs

        ''' <summary>
        ''' Gets/sets the error info.
        ''' </summary>
        Public Property ErrorInfo() As ProcessError
    End Class

    ''' <summary>
    ''' Same pattern for ProcessError, but with no expiry window set, so an error already stored
    ''' when connecting is raised whatever its age.
    ''' </summary>
    Friend Class ErrorStateReceiver
        Inherits ReceiverBase

        Public Event ErrorInfoReceived As EventHandler(Of ErrorStateReceivedEventArgs)

#Region " Public Methods "

        ''' <summary>
        ''' Try to connect to the server.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function TryConnectToServer() As Boolean
            Dim result As Boolean = MyBase.TryConnectToServer()

            If result Then
                ' Nothing here means either no listener or no error stored yet; in both cases no
                ' event is raised.
                Dim errInfo As ProcessError = Me.GetPropertyValue(Of ProcessError)()

                If Not errInfo Is Nothing Then
                    OnErrorInfoReceived(New ErrorStateReceivedEventArgs() With {.ErrorInfo = errInfo})
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gets the key name for the [ProcessError].
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetPropertyKey() As String
            Return valKeyName
        End Function

        ''' <summary>
        ''' Raises the <see cref="ErrorInfoReceived" /> event.
        ''' </summary>
        ''' <param name="e">The <see cref="ErrorStateReceivedEventArgs" /> instance containing the event data.</param>
        Protected Overridable Sub OnErrorInfoReceived(ByVal e As ErrorStateReceivedEventArgs)
            RaiseEvent ErrorInfoReceived(Me, e)
        End Sub

        Protected Overrides Sub OnTrackChanged(ByVal sender As Object, ByVal e As Tracking.TrackChangedEventArgs)
            ' Errors of another type under this key are ignored, so handlers only ever receive a
            ' ProcessError.
            If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is ProcessError Then
                Dim errInfo As ProcessError = CType(e.NewValue, ProcessError)
                OnErrorInfoReceived(New ErrorStateReceivedEventArgs() With {.ErrorInfo = errInfo})
            End If
        End Sub

#End Region

#Region " Declarations "
        ''' <summary>
        ''' Derived from the type's full name, like the other receivers' keys, so each receiver only
        ''' sees its own property.
        ''' </summary>
        Private Shadows valKeyName As String = GetType(ProcessError).FullName
#End Region

    End Class

#End Region

#Region " ProcessStateListReceiver "

    ''' <summary>
    ''' Watches the ProcessStates list and keeps the latest one in a shared field, so callers can
    ''' read it without holding a receiver.
    ''' </summary>
    Friend Class ProcessStateListReceiver
        Inherits ReceiverBase

        Public Event ProcessStateListReceived As EventHandler(Of ProcessStateListReceivedEventArgs)

        ''' <summary>
        ''' Gets the last received <see cref="ProcessStates" />.
        ''' </summary>
        Public Shared ReadOnly Property LastStateList() As ProcessStates
            Get
                Return lastList
            End Get
        End Property
        ''' <summary>
        ''' Shared by all instances and never cleared here, so it is Nothing until the first list
        ''' arrives and keeps the last list even after the receiver that got it is disposed.
        ''' </summary>
        Private Shared lastList As ProcessStates

#Region " Public Methods "

        ''' <summary>
        ''' Try to connect to the server.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function TryConnectToServer() As Boolean
            Dim result As Boolean = MyBase.TryConnectToServer()

            If result Then
                Dim procStateList As ProcessStates = Me.GetPropertyValue(Of ProcessStates)()

                If Not procStateList Is Nothing Then
                    ' Stored before the event is raised, so handlers that read LastStateList
                    ' already see the new list.
                    lastList = procStateList

                    OnProcessStateListReceived(New ProcessStateListReceivedEventArgs() With {.ProcessStateList = procStateList})
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gets the key name for the [ProcessStates].
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetPropertyKey() As String
            Return valKeyName
        End Function

        ''' <summary>
        ''' Raises the <see cref="ProcessStateListReceived" /> event.
        ''' </summary>
        ''' <param name="e">The <see cref="ProcessStateListReceivedEventArgs" /> instance containing the event data.</param>
        Protected Overridable Sub OnProcessStateListReceived(ByVal e As ProcessStateListReceivedEventArgs)
            RaiseEvent ProcessStateListReceived(Me, e)
        End Sub

        Protected Overrides Sub OnTrackChanged(ByVal sender As Object, ByVal e As Tracking.TrackChangedEventArgs)
            If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is ProcessStates Then
                Dim procStateList As ProcessStates = CType(e.NewValue, ProcessStates)
                If Not procStateList Is Nothing Then
                    ' Change notifications update the same shared field, so whichever instance
                    ' received a list last decides what LastStateList returns.
                    lastList = procStateList
                End If
                OnProcessStateListReceived(New ProcessStateListReceivedEventArgs() With {.ProcessStateList = procStateList})
            End If
        End Sub

#End Region

#Region " Declarations "
        Private Shadows valKeyName As String = GetType(ProcessStates).FullName
#End Region
    End Class

#End Region


#Region " ProcessingQueueStateReceiver "

    ''' <summary>
    ''' Like ProcessStateListReceiver, but the last queue state is kept per instance, so each
    ''' receiver reports only what it received itself.
    ''' </summary>
    Friend Class ProcessingQueueStateReceiver
        Inherits ReceiverBase

        Public Event QueueInfoReceived As EventHandler(Of ProcessingQueueStateReceivedEventArgs)

        ''' <summary>
        ''' Gets the last received queue state.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LastQueueInfo() As QueueState
            Get
                Return lastQueueState
            End Get
        End Property
        Private lastQueueState As QueueState

#Region " Public Methods "

        ''' <summary>
        ''' Try to connect to the server.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function TryConnectToServer() As Boolean
            Dim result As Boolean = MyBase.TryConnectToServer()

            If result Then
                Dim queueInfo As QueueState = Me.GetPropertyValue(Of QueueState)()

                If Not queueInfo Is Nothing Then
                    ' Saved before raising, so LastQueueInfo equals the event's QueueInfo inside
                    ' handlers.
                    lastQueueState = queueInfo
                    OnQueueInfoReceived(New ProcessingQueueStateReceivedEventArgs() With {.QueueInfo = queueInfo})
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gets the key name for the [QueueState].
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetPropertyKey() As String
            Return valKeyName
        End Function

        ''' <summary>
        ''' Raises the <see cref="QueueInfoReceived" /> event.
        ''' </summary>
        ''' <param name="e">The <see cref="ProcessingQueueStateReceivedEventArgs" /> instance containing the event data.</param>
        Protected Overridable Sub OnQueueInfoReceived(ByVal e As ProcessingQueueStateReceivedEventArgs)
            RaiseEvent QueueInfoReceived(Me, e)
        End Sub

        Protected Overrides Sub OnTrackChanged(ByVal sender As Object, ByVal e As Tracking.TrackChangedEventArgs)
            If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is QueueState Then
                Dim queueInfo As QueueState = CType(e.NewValue, QueueState)
                ' Change notifications update the same field, so LastQueueInfo holds the newest
                ' value from either the connect read or a change.
                lastQueueState = queueInfo
                OnQueueInfoReceived(New ProcessingQueueStateReceivedEventArgs() With {.QueueInfo = queueInfo})
            End If
        End Sub

#End Region

#Region " Declarations "
        Private Shadows valKeyName As String = GetType(QueueState).FullName
#End Region
    End Class

#End Region

#Region " RecordStateReceiver "

    Friend Class RecordStateReceivedEventArgs
        Inherits CvEventArgs

        ''' <summary>
        ''' Gets/sets the record state.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property RecordState() As RecordState
    End Class

    ''' <summary>
    ''' Watches the RecordState property and raises RecordnfoReceived; it never sets
    ''' stateExpiryTimeSpan, so ReceiverBase's TimeSpan.MinValue stays in force.
    ''' </summary>
    Friend Class RecordStateReceiver
        Inherits ReceiverBase

        Public Event RecordnfoReceived As EventHandler(Of RecordStateReceivedEventArgs)

#Region " Public Methods "

        ''' <summary>
        ''' Try to connect to the server.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function TryConnectToServer() As Boolean
            Dim result As Boolean = MyBase.TryConnectToServer()

            If result Then
                Dim fileState As RecordState = Me.GetPropertyValue(Of RecordState)()

                ' With the span at TimeSpan.MinValue, DoesStateExpire returns False, so this check
                ' passes any non-Nothing record state.
                If Not fileState Is Nothing AndAlso Not DoesStateExpire(fileState) Then
                    OnFileStateReceived(New RecordStateReceivedEventArgs() With {.RecordState = fileState})
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gets the key name for the [RecordState].
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetPropertyKey() As String
            Return valKeyName
        End Function

        ''' <summary>
        ''' Raises the <see cref="RecordnfoReceived" /> event.
        ''' </summary>
        ''' <param name="e">The <see cref="RecordStateReceivedEventArgs" /> instance containing the event data.</param>
        Protected Overridable Sub OnFileStateReceived(ByVal e As RecordStateReceivedEventArgs)
            RaiseEvent RecordnfoReceived(Me, e)
        End Sub

        Protected Overrides Sub OnTrackChanged(ByVal sender As Object, ByVal e As Tracking.TrackChangedEventArgs)
            ' Values of another type under this key are skipped, so handlers only receive
            ' RecordState instances.
            If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is RecordState Then
                Dim recState As RecordState = CType(e.NewValue, RecordState)
                OnFileStateReceived(New RecordStateReceivedEventArgs() With {.RecordState = recState})
            End If
        End Sub

#End Region

#Region " Declarations "
        ''' <summary>
        ''' Built from RecordState's full name; a different type name would make both the initial
        ''' read and the change filter look at another property.
        ''' </summary>
        Private Shadows valKeyName As String = GetType(RecordState).FullName
#End Region
    End Class

#End Region

End Namespace
