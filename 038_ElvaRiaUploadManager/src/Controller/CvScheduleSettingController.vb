' Reads or replaces the upload schedule settings in a worker run and reports the resulting
' settings in the finished event. Passing Nothing requests a read; passing a ScheduleSettings
' writes it and echoes it back.
Imports ElvaRiaPackageUtil
Imports ElvaRia.Upload.Components.Data.Schedule
Imports System.IO

Namespace Controller

  Friend Class CvScheduleSettingController
    Inherits CvManagerThreadController

    Protected Overrides Sub Run(ByVal parameter As Object)
      Dim currentSyncSettings As ScheduleSettings = Nothing
      Try
        Me.OnProcedureStarted(EventArgs.Empty)

        Dim intendedSyncSettings As ScheduleSettings = ConvertParameter(Of ScheduleSettings)(parameter)

        If intendedSyncSettings Is Nothing Then
          ' May still be Nothing when no schedule file exists or reading failed; the finished
          ' event then carries Nothing.
          currentSyncSettings = GetSyncSettings()
        Else
          SetSyncSettings(intendedSyncSettings)
          currentSyncSettings = intendedSyncSettings
        End If

        Dim args As New CvScheduleSettingChangedEventArgs() With {.CurrentScheduleSetting = currentSyncSettings}

        Me.OnProcedureFinished(args)

      Catch ex As System.Exception
        Me.OnProcedureAborted(New CvEventArgs(Nothing, ex))
      End Try

    End Sub

    Private Function GetSyncSettings() As ScheduleSettings
      Using schduleManager As New ScheduleManager()
        Dim scheduleFilePath As String = Nothing
        Try
          scheduleFilePath = ScheduleManager.GetScheduleFilePath()
          If Not String.IsNullOrEmpty(scheduleFilePath) AndAlso File.Exists(scheduleFilePath) Then
            Return schduleManager.GetScheduleSettings()
          End If
        Catch ex As Threading.ThreadAbortException
          Throw ex
        Catch ex As Exception
          ' Read errors other than thread aborts are logged and treated as no settings.
          Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{7A55D2BF-BFC2-4F58-A013-C22B13AE67DA}")
        End Try
      End Using

      Return Nothing
    End Function

    Private Sub SetSyncSettings(ByVal intendedSyncSettings As ScheduleSettings)
      Dim scheduleFilePath As String = Nothing
      Using schduleManager As New ScheduleManager()
        scheduleFilePath = ScheduleManager.GetScheduleFilePath()

        If String.IsNullOrEmpty(scheduleFilePath) Then
          ' With no stored path, the default location is used.
          scheduleFilePath = ScheduleManager.GetDefaultScheduleFilePath()
        End If

        schduleManager.SetScheduleSettings(intendedSyncSettings, scheduleFilePath)

        ' The path is stored only after a successful write, so later reads in GetSyncSettings find
        ' the file; write failures propagate to Run and raise the aborted event.
        ScheduleManager.SetScheduleFilePath(scheduleFilePath)

      End Using
    End Sub

  End Class

End Namespace
