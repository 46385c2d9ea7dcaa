' Runs online-account tasks chosen by a flags value. After checking the configured proxy, it saves
' the remote home settings, rewrites the local cache links in the current database, or both, and
' reports through the started, finished and aborted events.
Imports ElvaRiaPackageUtil

Namespace Controller

  Friend Class CvOnlineAccountInfoController
    Inherits CvManagerThreadController

    <Flags()> _
    Public Enum CommandOptions
      SaveSettings = 1
      UpdateCacheLinks = 2
    End Enum

    Public Sub New()
    End Sub

    Protected Overrides Sub Run(ByVal parameter As Object)
      Try
        Me.OnProcedureStarted(EventArgs.Empty)

        ' The parameter must be a CommandOptions value; anything else becomes 0, and only the
        ' proxy check runs. A value of 3 runs both tasks, saving the settings first.
        Dim ops As CommandOptions = ConvertParameter(Of CommandOptions)(parameter)

        If CvAccountData.OnlineAccount.Proxy IsNot Nothing Then
          Using net As CvNetEx = New CvNetEx()
            ' An unreachable proxy throws here, so neither task runs and the aborted event carries
            ' the message.
            If Not net.IsValidProxy(CvAccountData.OnlineAccount.Proxy) Then
              Throw New System.Exception("Unable to connect to the ElvaRia Online remote server." & vbCrLf & vbCrLf _
                                         & "Please check whether or not the Internet is accessible.")
            End If
          End Using
        End If

        If (ops And CommandOptions.SaveSettings) > 0 Then
          SaveOnlineAccountSettings()
        End If

        If (ops And CommandOptions.UpdateCacheLinks) > 0 Then
          UpdateCacheLinks()
        End If


        Me.OnProcedureFinished(EventArgs.Empty)

      Catch ex As System.Exception
        Me.OnProcedureAborted(New CvEventArgs(Nothing, ex))
      End Try

    End Sub

    Private Sub SaveOnlineAccountSettings()
      CvAccountData.OnlineAccount.SaveRemoteHomeSettingInfo()
    End Sub

    Private Sub UpdateCacheLinks()
      Using cvml As CvMediaLinkWriter = New CvMediaLinkWriter(CvState.GetCurrentState.DatabaseFilePath)
        cvml.UpdateLocalCacheLinks()
      End Using
    End Sub

  End Class

End Namespace
