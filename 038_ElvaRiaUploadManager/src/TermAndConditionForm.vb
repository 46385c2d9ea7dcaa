''' <summary>
''' Shows the license agreement from a configured URL and lets the user accept or decline it. The
''' constructor applies the title and text colors from UiCss. On load, the form checks the shared
''' online account's proxy; if the proxy is invalid, it reports the connection problem and leaves
''' the page empty. The two radio handlers turn the OK button on or off, and the button handlers set
''' DialogResult, which closes the form when it is shown modally.
''' </summary>
Friend Class TermAndConditionForm

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = UiCss.MainTitle
        Me.lblDescription.ForeColor = UiCss.NormalTextFontColor
        Me.rdoAgree.ForeColor = UiCss.NormalTextFontColor
        Me.rdoNotAgree.ForeColor = UiCss.NormalTextFontColor
        Me.btnOK.ForeColor = UiCss.NormalTextFontColor
        Me.btnCancel.ForeColor = UiCss.NormalTextFontColor
    End Sub
    Private Sub TermAndConditionForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Resets the choice to Not Agree each time the form loads.
        Me.rdoNotAgree.Checked = True
        Me.rdoAgree.Checked = False

        Using cvWebService As New ElvaRiaPackageUtil.CvNetEx
            If cvWebService.IsValidProxy(CvAccountData.OnlineAccount.Proxy) = False Then
                Dim strMsg As String = "Unable to connect to the ElvaRia Online remote server to retreive the license agreement." & vbCrLf & vbCrLf & _
                "Please check whether or not the Internet is accessible."
                MessageBox.Show(Me, strMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Returns before the browser URL is set, so the agreement is never requested
                ' without a valid proxy.
                Exit Sub
            Else
                Me.txtContent.Url = New System.Uri(My.Settings.TermAndConditionUrl)
            End If

        End Using
    End Sub

    Private Sub rdoNotAgree_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoNotAgree.CheckedChanged
        ' The early exit means only a newly checked Not Agree, while OK is still enabled, changes
        ' anything.
        If Me.rdoNotAgree.Checked = False OrElse Me.btnOK.Enabled = False Then Exit Sub
        Me.btnOK.Enabled = False
    End Sub

    Private Sub rdoAgree_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoAgree.CheckedChanged
        ' Agree is the only path that enables OK.
        If Me.rdoAgree.Checked = False OrElse Me.btnOK.Enabled = True Then Exit Sub
        Me.btnOK.Enabled = True
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
End Class
