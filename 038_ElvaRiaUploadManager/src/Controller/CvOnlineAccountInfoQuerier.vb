Imports ElvaRiaPackageUtil

Namespace Controller

  ''' <summary>
  ''' Background query of the online account: refreshes CvAccountData.OnlineAccount and loads its
  ''' remote settings from the home server; a failure aborts with the exception in CvEventArgs.
  ''' </summary>
  Friend Class CvOnlineAccountInfoQuerier
    Inherits CvManagerThreadController

    Protected Overrides Sub Run(ByVal parameter As Object)
      Try
        Me.OnProcedureStarted(EventArgs.Empty)
        CvAccountData.RefreshData()
        CvAccountData.OnlineAccount.LoadRemoteSetting(False, True)
        Me.OnProcedureFinished(EventArgs.Empty)
      Catch ex As System.Exception
        Me.OnProcedureAborted(New CvEventArgs(Nothing, ex))
      End Try
    End Sub

  End Class

End Namespace
