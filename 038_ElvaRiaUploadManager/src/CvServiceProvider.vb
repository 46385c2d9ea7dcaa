Imports ElvaRia.Upload.Manager.Controller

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
    End Sub

    Public Sub AddService(Of T)(ByVal instance As T)
        Me.Services.AddService(GetType(T), instance)
    End Sub

    ''' <summary>
    ''' The first online call: the account info query.
    ''' </summary>
    Public Sub StartServiceInitialCall()
        Dim querier = Me.GetServiceInType(Of CvOnlineAccountInfoQuerier)()
        If querier IsNot Nothing AndAlso Not querier.Running Then
            querier.Start(Nothing)
        End If
    End Sub

    Public Shadows Sub DisposeServices()
        Me.DisposeService(Of CvContentSyncStatusController)()
        Me.DisposeService(Of CvLibraryDatabaseChangeMonitor)()
        Me.DisposeService(Of CvServiceController)()
        Me.DisposeService(Of CvScheduleSettingController)()
        Me.DisposeService(Of CvOnlineAccountInfoController)()
        Me.DisposeService(Of CvOnlineAccountInfoQuerier)()
        MyBase.DisposeServices()
    End Sub
End Class
