' Lets the user choose whether a Windows service logs on as LocalSystem or as a named account, and
' writes that choice to the service. LoadServiceLoginDetails must run first. It records the
' service name and reads the current credential, which selects a radio button and fills the
' account fields. The text-change handlers and the apply button compare the boxes with
' definedCredential to decide whether anything new can be applied. Every write goes through
' SaveCredential, which writes directly for administrators and otherwise through the elevation
' path.
Imports ElvaRia.CvControls.UAC
Imports ElvaRia.Upload.Components.Controller
Imports System.ServiceProcess

Friend Class ServiceLoginSettingPanel

    Public Event PasswordEntered()


    ''' <summary>
    ''' Written into the password box when an existing named account is loaded, so the box is not
    ''' empty yet holds no real password; the apply checks treat this value as "no new password
    ''' entered".
    ''' </summary>
    Private Const EMPTY_PASSWORD As String = "{629CBAF6-4852-4FAD-A777-133600F18341}"
    Private Const EMPTY_PASSWORD_CONFIRM As String = "{8EB5958E-0AFA-4A71-B647-7AD4232D4AAF}"
    ''' <summary>
    ''' Set by LoadServiceLoginDetails; SaveCredential and LoadCredential build their service
    ''' manager from it, so it must be set before any load or save.
    ''' </summary>
    Private targetServiceName As String
    ''' <summary>
    ''' The named-account credential last read from, or successfully written to, the service; the
    ''' text boxes are compared against it to tell whether there is anything new to apply.
    ''' </summary>
    Private definedCredential As WindowsService.ServiceStartCredential
    Private localSystemCredential As WindowsService.ServiceStartCredential

    Private Sub rdoDefinedAccount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoDefinedAccount.CheckedChanged
        Me.pnlCrendetials.Enabled = Me.rdoDefinedAccount.Checked
    End Sub

    Private Sub txtAccountName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAccountName.TextChanged
        UpdateApplyDefinedCredentialButton()
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        UpdateApplyDefinedCredentialButton()
    End Sub

    Private Sub txtPasswordConfirm_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        UpdateApplyDefinedCredentialButton()
    End Sub

    Private Sub btnApplyDefinedAccount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApplyDefinedAccount.Click
        SaveAsDefinedAccount()
        UpdateApplyDefinedCredentialButton()
    End Sub

    ''' <summary>
    ''' Enables apply only when the boxes differ from definedCredential. Example: after loading
    ''' account "svc", the password box holds the placeholder, so the button stays disabled until
    ''' the name changes or a real password is typed. With no credential held, any non-empty name
    ''' enables it.
    ''' </summary>
    Private Sub UpdateApplyDefinedCredentialButton()
        Dim enableBtn As Boolean = False

        Dim account As String = Me.txtAccountName.Text
        Dim password As String = Me.txtPassword.Text

        If Not (Me.definedCredential Is Nothing) Then
            If account <> Me.definedCredential.UserName Then
                enableBtn = True
            ElseIf Not Me.definedCredential.Password Is Nothing Then
                If password = EMPTY_PASSWORD Then
                    enableBtn = False
                ElseIf Me.definedCredential.Password <> password Then
                    enableBtn = True
                End If

            ElseIf password = EMPTY_PASSWORD Then
                enableBtn = False
            Else
                enableBtn = True
            End If
        ElseIf Not String.IsNullOrEmpty(account) Then
            enableBtn = True
        End If

        Me.btnApplyDefinedAccount.Enabled = enableBtn
        Me.btnApplyDefinedAccount.Refresh()
    End Sub

    Public Sub LoadServiceLoginDetails(ByVal serviceName As String)
        Me.targetServiceName = serviceName
        ' Fills any {0} placeholder in the group box caption with the service name.
        Me.gbServiceCredential.Text = String.Format(Me.gbServiceCredential.Text, Me.targetServiceName)
        Me.LoadCredential()
    End Sub

    Public Function SaveServiceLoginDetails() As Boolean
        ' The LocalSystem path runs only when its radio button is both enabled and checked; in
        ' every other case the named-account path runs.
        If Me.rdoLocalSystemAccount.Enabled AndAlso Me.rdoLocalSystemAccount.Checked Then
            Return Me.SaveAsLocalSystemAccount()
        Else
            Return Me.SaveAsDefinedAccount()
        End If
    End Function


    Private Function SaveAsLocalSystemAccount() As Boolean
        ' Returns False without writing when no named credential is held, or when the held one
        ' already equals LocalSystem.
        If Me.definedCredential Is Nothing Then
            Return False
        End If

        If Me.definedCredential.UserName = WindowsService.ServiceStartCredential.LocalSystem.UserName AndAlso Me.definedCredential.Password = WindowsService.ServiceStartCredential.LocalSystem.Password Then
            Return False
        Else
            Return Me.SaveCredential(WindowsService.ServiceStartCredential.LocalSystem)
        End If
    End Function

    Private Function SaveAsDefinedAccount() As Boolean

        Dim newUsername As String = Me.txtAccountName.Text
        Dim newPassword As String = Me.txtPassword.Text

        ' The placeholder and empty-name checks show a message and return False before anything is
        ' compared or written.
        If newPassword = EMPTY_PASSWORD Then
            MsgBox("Please enter a valid password.", MsgBoxStyle.Exclamation, "ElvaRia Digital Video Recorder")
        ElseIf String.IsNullOrEmpty(newUsername) Then
            MessageBox.Show(Me, "No username is found. Please ensure a username is entered.", Me.targetServiceName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf Not Me.definedCredential Is Nothing AndAlso Me.definedCredential.UserName = newUsername AndAlso Me.definedCredential.Password = newPassword Then

        Else
            ' An unchanged name and password return False without a write. Otherwise the new
            ' credential is written and kept only on success, so the next button check sees it as
            ' already saved.
            Dim newCredential As New WindowsService.ServiceStartCredential
            newCredential.UserName = newUsername
            newCredential.Password = newPassword

            If Me.SaveCredential(newCredential) Then
                Me.definedCredential = newCredential
                Return True
            End If


        End If

        Return False
    End Function

    ''' <summary>
    ''' Unlike SaveAsLocalSystemAccount, writes LocalSystem without looking at the credential
    ''' currently held.
    ''' </summary>
    Public Function SaveLocalSystemCredential() As Boolean
        Return Me.SaveCredential(WindowsService.ServiceStartCredential.LocalSystem)
    End Function


    Private Function SaveCredential(ByVal credential As WindowsService.ServiceStartCredential) As Boolean
        Dim serviceManager As New WindowsService.WindowsServiceManager(targetServiceName)
        Try
            ' For administrators, the credential is written directly, and success is assumed if no
            ' exception is thrown. Other users go through SetCredentialInUAC with this
            ' executable's path, and its result is returned.
            If CvUACManagement.IsUserAnAdmin Then
                serviceManager.SetCredential(credential)
                Return True
            Else
                Return serviceManager.SetCredentialInUAC(credential, Application.ExecutablePath)
            End If

        Catch ex As WindowsService.WindowsServiceException
            Dim errorMessage As String = Nothing
            ' Error code 2 gets a message asking to run as administrator; every other service
            ' error shows its own message and code.
            If ex.ErrorCode = 2 Then
                errorMessage = "Could not apply the authentication credentials to the service. Please run ElvaRia Library Server as Administrator and try again."
            End If

            If Not String.IsNullOrEmpty(errorMessage) Then
                MessageBox.Show(Me, errorMessage, Me.targetServiceName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show(Me, String.Format("Could not apply the authentication credentials to the service. {0}, error code: {1}", ex.ErrorMessage, ex.ErrorCode), Me.targetServiceName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False

        Catch ex As Exception
            MessageBox.Show(Me, String.Format("Could not apply the authentication credentials to the service. {0}.", ex.Message), Me.targetServiceName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False

        End Try
    End Function

    Private Function LoadCredential() As WindowsService.ServiceStartCredential

        Dim serviceManager As New WindowsService.WindowsServiceManager(Me.targetServiceName)
        Dim credential As WindowsService.ServiceStartCredential = serviceManager.GetCredential
        If Not credential Is Nothing Then
            ' A name counts as LocalSystem either as it stands or once prefixed with "NT
            ' AUTHORITY\", so both the bare and the qualified form select the LocalSystem button.
            If credential.UserName = WindowsService.ServiceStartCredential.LocalSystem.UserName OrElse String.Format("NT AUTHORITY\{0}", credential.UserName) = WindowsService.ServiceStartCredential.LocalSystem.UserName Then
                Me.rdoLocalSystemAccount.Checked = True
                Me.localSystemCredential = credential
            Else
                Me.definedCredential = credential
                Me.txtAccountName.Text = credential.UserName
                Me.txtPassword.Text = EMPTY_PASSWORD
                Me.rdoDefinedAccount.Checked = True
            End If

            ' Runs after the radio change so the fields follow whichever button was checked;
            ' nothing changes when the service returns no credential.
            Me.pnlCrendetials.Enabled = Me.rdoDefinedAccount.Checked
        End If
        Return credential


    End Function

    Public Function IsServiceLogOnAsLocalSystemAccount() As Boolean
        ' True only when the loaded credential was LocalSystem, its name is literally
        ' "LocalSystem", and that radio button is still checked.
        Return Not IsNothing(Me.localSystemCredential) AndAlso Me.localSystemCredential.UserName = "LocalSystem" AndAlso Me.rdoLocalSystemAccount.Checked
    End Function


    Private Sub txtPassword_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPassword.KeyPress
        Try
            ' Marking Enter as handled keeps it out of the text box, and the event lets the host
            ' treat Enter as a submit.
            If e.KeyChar = ControlChars.Cr Then
                e.Handled = True
                RaiseEvent PasswordEntered()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
