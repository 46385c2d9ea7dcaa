Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRia.Upload.Manager.ServiceIPC

''' <summary>
''' The manager's service host: holds the background controllers and monitors that the panels
''' look up through GetServiceInType.
''' </summary>
Friend Class CvServiceProvider
    Inherits Components.CvServiceProvider

    Public Sub InitializeServices()
        Me.CreateServices()
    End Sub

    Protected Overrides Sub CreateServices()
        MyBase.CreateServices()
        Me.CreateService(Of CvOnlineAccountInfoQuerier)()
        Me.CreateService(Of CvOnlineAccountInfoController)()
        Me.CreateService(Of CvScheduleSettingController)()
        Me.CreateService(Of CvServiceController)()
        Me.CreateService(Of CvLibraryDatabaseChangeMonitor)()
        Me.AddService(Of CvContentSyncStatusController)(New CvContentSyncStatusController(Me.Services))
        Me.CreateService(Of ServiceStateReceiver)()
        Me.CreateService(Of ProcessStateListReceiver)()
        Me.CreateService(Of ProcessingQueueStateReceiver)()
        Me.CreateService(Of FileStateReceiver)()
        Me.CreateService(Of ErrorStateReceiver)()
        Me.CreateService(Of RecordStateReceiver)()
    End Sub

    Public Sub AddService(Of T)(ByVal instance As T)
        Me.Services.AddService(GetType(T), instance)
    End Sub

    ''' <summary>
    ''' The first online call: the account info query; the receivers join the upload service's
    ''' Service track if the tracks server holds it as they connect; one that finds no tracks server
    ''' joins at the 2-second refresh that finds it online, if the track is there then (a track
    ''' added later is not joined: TrackAdded only writes a line).
    ''' </summary>
    Public Sub StartServiceInitialCall()
        Dim querier = Me.GetServiceInType(Of CvOnlineAccountInfoQuerier)()
        If querier IsNot Nothing AndAlso Not querier.Running Then
            querier.Start(Nothing)
        End If
        Me.GetServiceInType(Of ServiceStateReceiver)().TryConnectToServer()
        Me.GetServiceInType(Of ProcessStateListReceiver)().TryConnectToServer()
        Me.GetServiceInType(Of ProcessingQueueStateReceiver)().TryConnectToServer()
        Me.GetServiceInType(Of FileStateReceiver)().TryConnectToServer()
        Me.GetServiceInType(Of ErrorStateReceiver)().TryConnectToServer()
        Me.GetServiceInType(Of RecordStateReceiver)().TryConnectToServer()
    End Sub

    Public Shadows Sub DisposeServices()
        Me.DisposeService(Of RecordStateReceiver)()
        Me.DisposeService(Of ErrorStateReceiver)()
        Me.DisposeService(Of FileStateReceiver)()
        Me.DisposeService(Of ProcessingQueueStateReceiver)()
        Me.DisposeService(Of ProcessStateListReceiver)()
        Me.DisposeService(Of ServiceStateReceiver)()
        Me.DisposeService(Of CvContentSyncStatusController)()
        Me.DisposeService(Of CvLibraryDatabaseChangeMonitor)()
        Me.DisposeService(Of CvServiceController)()
        Me.DisposeService(Of CvScheduleSettingController)()
        Me.DisposeService(Of CvOnlineAccountInfoController)()
        Me.DisposeService(Of CvOnlineAccountInfoQuerier)()
        MyBase.DisposeServices()
    End Sub
End Class
