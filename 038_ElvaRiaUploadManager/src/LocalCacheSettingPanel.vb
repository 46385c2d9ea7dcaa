' Shows and saves the account's local cache server address and local cache flag, keeping typed
' text in inputServerAddress and the last loaded or saved address in serverLocation. The Apply
' button is enabled only while those two differ. Enter or Apply writes the address into
' CvAccountData.OnlineAccount and starts a SaveSettings update, while the checkbox saves as soon
' as it changes. Query and controller completion handlers reload the controls and reset the
' baseline, and QueryRunning guards keep those programmatic control updates from counting as user
' edits.
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRia.Upload.Components

Friend Class LocalCacheSettingPanel
    Inherits ContentPanelWithAccountInfo

#Region "Default variabes for comparision"

    ''' <summary>
    ''' Baseline address, set when account info loads or a save finishes; Apply is compared against
    ''' it.
    ''' </summary>
    Private serverLocation As String
    ''' <summary>
    ''' Latest address typed by the user, or the loaded address after a query.
    ''' </summary>
    Private inputServerAddress As String
#End Region

#Region "Constructor"

    Public Sub New()
        Me.InitializeComponent()
        Me.lblTitle.ForeColor = UiCss.TitleFontColor
        Me.lblServerAddress.ForeColor = UiCss.TitleFontColor

        Me.lblDescription.ForeColor = UiCss.NormalTextFontColor
        Me.lblServerLocationDescription.ForeColor = UiCss.NormalTextFontColor
        Me.chkDisableLocalCache.ForeColor = UiCss.NormalTextFontColor

        Me.btnApply.Enabled = False
        Me.btnApply.ForeColor = UiCss.NormalTextFontColor
    End Sub
#End Region

#Region "user actions"

    Private Sub txtServerAddress_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtServerAddress.KeyPress
        ' Chr(13) is the Enter key, so Enter saves the same way as clicking Apply.
        If e.KeyChar = Chr(13) Then
            SaveLocalCacheServerAddress()
        End If
    End Sub

    Private Sub txtServerAddress_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtServerAddress.TextChanged
        inputServerAddress = Me.txtServerAddress.Text
        ' While a query fills the text box the button is left alone; AccountInfoQuerier_Finished
        ' sets it explicitly.
        If Not QueryRunning Then
            UpdateApplyButtonStatus()
        End If
    End Sub

    Private Sub chkDisableLocalCache_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkDisableLocalCache.CheckedChanged
        ' Without this guard, setting the checkbox from loaded account data would start a save.
        If Not QueryRunning Then
            SaveLocalCacheEnableStatus()
        End If
    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        SaveLocalCacheServerAddress()
    End Sub

    Private Sub UpdateApplyButtonStatus(ByVal buttonEnabled As Boolean)
        CvUiUtil.UpdateControlEnableStatus(Me.btnApply, buttonEnabled)
        If buttonEnabled Then
            CvUiUtil.UpdateControlForeColor(Me.btnApply, UiCss.ActivatedTextFontColor)
        Else
            CvUiUtil.UpdateControlForeColor(Me.btnApply, UiCss.NormalTextFontColor)
        End If
    End Sub

    ''' <summary>
    ''' With baseline "a", typing "b" enables Apply and retyping "a" disables it; the overload is
    ''' called only when the state actually changes.
    ''' </summary>
    Private Sub UpdateApplyButtonStatus()
        Dim enableButton = True
        If serverLocation = inputServerAddress Then
            enableButton = False
        End If
        If Me.btnApply.Enabled <> enableButton Then
            UpdateApplyButtonStatus(enableButton)
        End If
    End Sub

#End Region

#Region "update account info"

    Protected Overrides Sub AccountInfoQuerier_Finished(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.AccountInfoQuerier_Finished(sender, e)

        Dim accountInfo As CvHomeUser = CvAccountData.OnlineAccount
        ' Set directly because TextChanged skips the button update during the query, and the
        ' baseline is set last so Apply ends disabled.
        inputServerAddress = accountInfo.CacheServerAddress
        CvUiUtil.UpdateControlText(Me.txtServerAddress, accountInfo.CacheServerAddress)
        CvUiUtil.UpdateCheckStatus(Me.chkDisableLocalCache, accountInfo.IsLocalCacheEnabled)
        serverLocation = accountInfo.CacheServerAddress

        UpdateApplyButtonStatus(False)
    End Sub

    Protected Overrides Sub AccountInfoQuerier_Aborted(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.AccountInfoQuerier_Aborted(sender, e)
        ' After an abort, recompute Apply from the current input and baseline.
        UpdateApplyButtonStatus()
    End Sub

    Protected Overrides Sub AccountInfoController_Finished(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.AccountInfoController_Finished(sender, e)
        ' The saved address becomes the new baseline, so Apply stays disabled until the next edit.
        serverLocation = CvAccountData.OnlineAccount.CacheServerAddress
        UpdateApplyButtonStatus(False)
    End Sub

    Private Sub SaveLocalCacheServerAddress()
        If UpdateRunning Then
            Return
        End If

        ' An unchanged address sends nothing, so pressing Enter twice saves once; input arriving
        ' while an update runs is dropped.
        If inputServerAddress <> CvAccountData.OnlineAccount.CacheServerAddress Then
            CvAccountData.OnlineAccount.CacheServerAddress = inputServerAddress
            StartUpdateAccountInfo(CvOnlineAccountInfoController.CommandOptions.SaveSettings)
        End If
    End Sub

    Private Sub SaveLocalCacheEnableStatus()
        If UpdateRunning Then
            Return
        End If

        ' The checked state maps directly onto IsLocalCacheEnabled.
        Dim inputEnableLocalCacheStatus As Boolean = Me.chkDisableLocalCache.Checked
        If inputEnableLocalCacheStatus <> CvAccountData.OnlineAccount.IsLocalCacheEnabled Then
            CvAccountData.OnlineAccount.IsLocalCacheEnabled = inputEnableLocalCacheStatus
            StartUpdateAccountInfo(CvOnlineAccountInfoController.CommandOptions.SaveSettings)
        End If
    End Sub


#End Region
End Class
