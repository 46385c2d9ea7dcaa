' Handles two application-wide events: an unhandled exception shows its details in a message box,
' and losing the network shows a warning. Errors raised inside either handler are logged through
' CvLog, while thread aborts are rethrown.
Namespace My

    Partial Friend Class MyApplication

        Protected Function OnUnhandledExceptionOccurred(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) As Boolean Handles Me.UnhandledException
            Try
                MessageBox.Show(My.Application.Info.Title & " encountered an error, and needs to shut down." & vbCrLf & vbCrLf & "Please save your work and restart the program." & vbCrLf & vbCrLf & "We apologise if it causes any inconvenience." & vbCrLf & vbCrLf & "Error Details: " & vbCrLf & e.Exception.ToString(), My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                If My.Application.MainForm IsNot Nothing Then
                    ' Once a main form exists, ExitApplication is cleared so the program keeps
                    ' running after the message; before that, the framework's setting stands.
                    e.ExitApplication = False
                End If
                Return e.ExitApplication
            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while application is starting up.", "{6C824003-EE23-4fd5-BF98-8828313059CB}")
                ' If showing the message fails, the error is logged and True is returned without
                ' touching ExitApplication.
                Return True
            End Try
        End Function

        Protected Function OnNetworkAvailabilityChangedOccurred(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs) As Boolean Handles Me.NetworkAvailabilityChanged
            Try
                ' Only a change to unavailable produces a message; regaining the network is
                ' silent.
                If Not e.IsNetworkAvailable Then
                    MessageBox.Show(My.Application.Info.Title & " detected that the network is currently not available." & vbCrLf & vbCrLf & "You may want to save your current work to your local machine.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while handling network availability changed event.", "{8D0E176F-937B-411a-A9F3-02B66C0D928E}")
                Return e.IsNetworkAvailable
            End Try
            ' Returns False on every path without an exception; only the failure path returns the
            ' availability flag.
            Return False
        End Function

    End Class

End Namespace
