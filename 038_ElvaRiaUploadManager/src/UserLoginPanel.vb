' Lets the user enter online account credentials. On save, it checks the inputs and Internet
' reachability through the account's proxy, asks for terms-and-conditions acceptance when the
' username changes, stores the credentials on the shared online account and starts the inherited
' account-info query. When that query finishes, the text boxes are refilled from the account.
' Exceptions are logged and reported in the same error dialog as validation failures.
Imports ElvaRia.Upload.Components

Friend Class UserLoginPanel
    Inherits ContentPanelWithAccountInfo

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.BackColor = UiCss.GrayOutBackColor
        Me.lblTitle.ForeColor = UiCss.TitleFontColor
        Me.lblUserName.ForeColor = UiCss.NormalTextFontColor
        Me.lblPassword.ForeColor = UiCss.NormalTextFontColor
        Me.btnSave.ForeColor = UiCss.NormalTextFontColor
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' A non-empty reason marks failure; it stays Nothing on success, so no dialog appears at
        ' the end.
        Dim reason As String = Nothing
        Try
            Dim userName As String = Me.txtUserName.Text
            Dim password As String = Me.txtPassword.Text
            Dim account As CvHomeUser = CvAccountData.OnlineAccount

            If String.IsNullOrEmpty(userName) Then
                reason = "Please enter the username."
            ElseIf String.IsNullOrEmpty(password) Then
                reason = "Please enter the password"
            Else
                Using cvNet As New ElvaRiaPackageUtil.CvNetEx
                    If Not cvNet.IsValidProxy(account.Proxy) Then
                        reason = "Cannot connect to the Internet to verify the username and password. Please ensure your computer can access the Internet, and try again."
                    End If
                End Using
            End If

            ' The terms are shown only for a different username; saving the same name with a new
            ' password skips them.
            If String.IsNullOrEmpty(reason) AndAlso (Not account.UserName = userName) Then
                Using termAndCondition As New TermAndConditionForm()
                    If termAndCondition.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                        ' Declining returns without any message and leaves the stored credentials
                        ' unchanged.
                        Return
                    End If
                End Using
            End If

            If String.IsNullOrEmpty(reason) Then
                account.UserName = userName
                account.Password = password
                ' The result of this query is handled by AccountInfoQuerier_Finished below.
                Me.StartQueryAccountInfo()
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{C73DE966-95EB-4DF1-84F8-7974495EEBF3}")
            reason = String.Format("Error occurred while saving credential to library.{0}{0}Error: {1}", vbNewLine, ex.Message)
        End Try

        If Not String.IsNullOrEmpty(reason) Then
            MessageBox.Show(Me, reason, "ElvaRia Online", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Protected Overrides Sub AccountInfoQuerier_Finished(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Base handling runs first; then both boxes show whatever values the account holds
        ' afterwards.
        MyBase.AccountInfoQuerier_Finished(sender, e)

        Dim account As CvHomeUser = CvAccountData.OnlineAccount
        CvUiUtil.UpdateControlText(Me.txtUserName, account.UserName)
        CvUiUtil.UpdateControlText(Me.txtPassword, account.Password)
    End Sub
End Class
