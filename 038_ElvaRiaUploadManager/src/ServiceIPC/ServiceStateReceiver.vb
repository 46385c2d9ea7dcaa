' Turns service state from the tracking layer into ServiceStateReceived events. State arrives
' three ways: a one-time read right after a successful connect, track changes that carry a
' ServiceState, and track manager online/offline status changes, for which a fixed message is
' built. All three paths end in OnServiceStateReceived, which subclasses can override.
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components
Imports ElvaRia.Upload.Components.IPC.ServiceIPC
Imports ElvaRia.Upload.Components.IPC

Namespace ServiceIPC
Friend Class ServiceStateReceiver
    Inherits ReceiverBase

    Public Event ServiceStateReceived As EventHandler(Of ServiceStateReceivedEventArgs)

    ''' <summary>
    ''' The type's full name is the key handed to the base class through GetPropertyKey.
    ''' </summary>
    Private valKeyName As String = GetType(ServiceState).FullName

    ''' <summary>
    ''' The event fires only when the connect succeeds and a non-null state is read; the connect
    ''' result is returned either way.
    ''' </summary>
    Public Overrides Function TryConnectToServer() As Boolean
        Dim result As Boolean = MyBase.TryConnectToServer()

        If (result) Then
            Dim state As ServiceState = GetPropertyValue(Of ServiceState)()

            If (Not state Is Nothing) Then
                OnServiceStateReceived(New ServiceStateReceivedEventArgs() With {.ServiceState = state})
            End If
        End If
        Return result
    End Function

    Protected Overrides Function GetPropertyKey() As String
        Return valKeyName
    End Function

    Protected Overridable Sub OnServiceStateReceived(ByVal e As ServiceStateReceivedEventArgs)
        RaiseEvent ServiceStateReceived(Me, e)
    End Sub

#Region "    Notification when Service state is available from Track manager."
    ''' <summary>
    ''' Values of other types, and states with a null or empty message, raise nothing.
    ''' </summary>
    Protected Overrides Sub OnTrackChanged(ByVal sender As Object, ByVal e As ElvaRia.Tracking.TrackChangedEventArgs)
        If (Not e.NewValue Is Nothing) AndAlso (TypeOf e.NewValue Is ServiceState) Then
            Dim newState As ServiceState = CType(e.NewValue, ServiceState)

            If (Not String.IsNullOrEmpty(newState.Message)) Then
                OnServiceStateReceived(New ServiceStateReceivedEventArgs With {.ServiceState = newState})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Statuses other than Online and Offline leave newState as Nothing, so no event is raised.
    ''' </summary>
    Protected Overrides Sub OnTrackManagerStatusChanged(ByVal sender As Object, ByVal status As ElvaRia.Tracking.TrackStatus)
        Dim newState As ServiceState = Nothing

        If (status = Tracking.TrackStatus.Online) Then
            newState = New ServiceState() With {.Message = "ElvaRia Online Upload Service is online."}
        ElseIf (status = Tracking.TrackStatus.Offline) Then
            newState = New ServiceState() With {.Message = "ElvaRia Online Upload Service is offline."}
        End If
        If (Not newState Is Nothing) Then
            OnServiceStateReceived(New ServiceStateReceivedEventArgs() With {.ServiceState = newState})
        End If
    End Sub
#End Region

End Class
End Namespace
