' Defines the event argument types that the controllers pass to their starting and finished
' notifications. The content-sync controller reports the category or record it changed. The
' schedule controller reports the settings now in effect. The service controller reports the
' requested status when it starts and the resulting status when it finishes.
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components.Data.Schedule

Namespace Controller

#Region "CvContentSyncStatusController"

  Friend Class CvContentSyncStatusChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Holds either a CvCate of records or a single record, exactly as it was passed in, so
    ''' handlers must type-test it.
    ''' </summary>
    Private _ContentData As Object
    Public Property ContentData() As Object
      Get
        Return Me._ContentData
      End Get

      Set(ByVal value As Object)
        Me._ContentData = value
      End Set
    End Property
  End Class

#End Region

#Region "CvScheduleSettingController"

  Friend Class CvScheduleSettingChangedEventArgs
    Inherits EventArgs
    Private _CurrentScheduleSetting As ScheduleSettings

    Public Property CurrentScheduleSetting() As ScheduleSettings
      Get
        Return Me._CurrentScheduleSetting
      End Get

      Set(ByVal value As ScheduleSettings)
        Me._CurrentScheduleSetting = value
      End Set
    End Property
  End Class

#End Region

#Region "CvServiceController"

  Friend Class CvServiceStatusChangingEventArgs
    Inherits EventArgs

    Private _IntendedServiveStatus As ServiceProcess.ServiceControllerStatus

    Public Property IntendedServiveStatus() As ServiceProcess.ServiceControllerStatus
      Get
        Return Me._IntendedServiveStatus
      End Get

      Set(ByVal value As ServiceProcess.ServiceControllerStatus)
        Me._IntendedServiveStatus = value
      End Set
    End Property

  End Class

  Friend Class CvServiceStatusChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Can be 0 rather than a defined status when the service was not found or was already in the
    ''' requested state.
    ''' </summary>
    Private _CurrentServiceStatus As ServiceProcess.ServiceControllerStatus
    Public Property CurrentServiceStatus() As ServiceProcess.ServiceControllerStatus
      Get
        Return Me._CurrentServiceStatus
      End Get

      Set(ByVal value As ServiceProcess.ServiceControllerStatus)
        Me._CurrentServiceStatus = value
      End Set
    End Property

  End Class

#End Region

End Namespace
