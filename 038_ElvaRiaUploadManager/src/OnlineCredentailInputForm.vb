' Collects the online account username and password, prefilled from the stored account when one
' exists. OK runs SaveLoginCredential and closes the form only when it returns True, so invalid
' input keeps the form open for correction. Cancel closes the form without any checks. Validation
' first rejects empty fields, then builds a CvHomeUser and calls LoadRemoteSetting on it. The
' account is accepted only if Exists is true afterwards. Each kind of failure maps to its own
' message box.
Imports System.Windows.Forms

Friend Class OnlineCredentailInputForm
    Public Sub New()
        InitializeComponent()
        InitializeControls()
    End Sub

    Private Sub InitializeControls()
        Me.Text = UiCss.MainTitle
    End Sub

    Private Sub OnlineCredentailInputForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no stored account, both text boxes keep their designer values.
        If (CvAccountData.OnlineAccount IsNot Nothing) Then
            With CvAccountData.OnlineAccount
                If Not String.IsNullOrEmpty(.UserName) Then
                    txtUserName.Text = .UserName
                Else
                    txtUserName.Text = String.Empty
                End If
                If Not String.IsNullOrEmpty(.Password) Then
                    txtPassword.Text = .Password
                Else
                    txtPassword.Text = String.Empty
                End If
            End With
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If SaveLoginCredential() Then
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns True only when both fields are non-empty, the remote load completes and the account
    ''' exists. Every other path shows exactly one message and returns False.
    ''' </summary>
    Private Function SaveLoginCredential() As Boolean
        Dim userName As String = txtUserName.Text
        Dim password As String = txtPassword.Text

        ' The username is checked before the password, so when both are empty only the username
        ' message appears. Whitespace-only input passes this check.
        If String.IsNullOrEmpty(userName) Then
            MessageBox.Show( _
                Me, _
                "Account username is missing.", _
                UiCss.MainTitle, _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error)

            Return False
        End If

        If String.IsNullOrEmpty(password) Then
            MessageBox.Show( _
                Me, _
                "Account password is missing.", _
                UiCss.MainTitle, _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error)

            Return False
        End If

        Dim account As New Components.CvHomeUser With {
            .UserName = userName,
            .Password = password
        }

        Try
            ' Exists is read only after this call, so the call must come before the check below.
            ' Its exceptions fall to the typed handlers that follow.
            account.LoadRemoteSetting(True, True)

            'Make sure the account exists.
            If Not account.Exists Then
                MessageBox.Show( _
                    Me, _
                    "ElvaRia Online is not able to retrieve the account details from the remote server. Please make sure the username and password are corrent.", _
                    UiCss.MainTitle, _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Error)

                Return False
            End If

            Return True

        Catch ex As Net.WebException
            MessageBox.Show( _
                Me, _
                String.Format("ElvaRia Online is not able to retrieve the account details from remote server. Please make sure the Internet connection is available.{1}{1}Error: {0}", ex.Message, vbCrLf), _
                UiCss.MainTitle, _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error)

            Return False

        Catch ex As Security.SecurityException
            MessageBox.Show( _
                Me, _
                String.Format("ElvaRia Online is not able to save the account details to local server. Please make sure you have sufficient permission to access the local registry.{1}{1}Error: {0}", ex.Message, vbCrLf), _
                UiCss.MainTitle, _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error)

            Return False

        Catch ex As Threading.ThreadAbortException
            ' Thread aborts are rethrown rather than shown as a save failure.
            Throw ex

        Catch ex As Exception
            ' Any remaining exception is reported with its message, and the form stays open.
            MessageBox.Show( _
                Me, _
                String.Format("ElvaRia Online is not able to save ElvaRia Online account details to local server.{1}{1}Error: {0}", ex.Message, vbCrLf), _
                UiCss.MainTitle, _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error)

            Return False
        End Try
    End Function

End Class
