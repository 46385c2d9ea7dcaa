' Shows and edits the account's allowed-site list and its on/off flag, both held in
' CvAccountData.OnlineAccount. When the base class's account query finishes, the radio buttons,
' the enabled state of the site section and the list box binding are filled from that account.
' Adding a site (Enter key or button) and removing one (Delete key) change AllowedSites in place,
' refresh the list box's CurrencyManager, and then ask SaveRemoteHomeSettingInfo to start a save.
' The radio handlers act only while no query is running, and they save only when the flag actually
' changes.
Imports ElvaRia.Upload.Manager.Controller
Imports ElvaRiaPackageUtil.Log
Imports System.Windows.Forms

Friend Class RestrictedSitePanel
    Inherits ContentPanelWithAccountInfo
    Public Sub New()
        InitializeComponent()
        Me.lblTitle.ForeColor = UiCss.TitleFontColor
        Me.lblAllowedSites.ForeColor = UiCss.TitleFontColor
        Me.lblDescription.ForeColor = UiCss.NormalTextFontColor
        Me.rdoEnabled.ForeColor = UiCss.NormalTextFontColor
        Me.rdoDisabled.ForeColor = UiCss.NormalTextFontColor
        Me.lbRestrcitedSites.ForeColor = UiCss.NormalTextFontColor
        Me.lbRestrcitedSites.BackColor = UiCss.GrayOutBackColorLight
        Me.btnAddSite.ForeColor = UiCss.NormalTextFontColor
    End Sub
    ''' <summary>
    ''' Runs the base handler first, then copies the loaded account state into the controls.
    ''' Checking a radio button here can raise its CheckedChanged handler, but
    ''' UpdateSiteListEnableStatus then finds the flag equal to the value just read and does not
    ''' save.
    ''' </summary>
    Protected Overrides Sub AccountInfoQuerier_Finished(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.AccountInfoQuerier_Finished(sender, e)
        Dim isReferrerEnabled As Boolean = CvAccountData.OnlineAccount.IsReferrerEnabled
        If (isReferrerEnabled) Then
            CvUiUtil.UpdateCheckStatus(rdoEnabled, True)
        Else
            CvUiUtil.UpdateCheckStatus(rdoDisabled, True)
        End If
        Me.EnableSiteSection(isReferrerEnabled)
        'Update website list.
        CvUiUtil.LoadListControlDataSource(Of String)(Me.lbRestrcitedSites, CvAccountData.OnlineAccount.AllowedSites, Nothing)
    End Sub
    Private Sub rdoEnabled_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoEnabled.CheckedChanged
        If Not Me.QueryRunning AndAlso Me.rdoEnabled.Checked Then
            Me.EnableSiteSection(True)
            ' Handles pending window messages so the section redraws enabled before the save
            ' request starts.
            Application.DoEvents()
            Me.UpdateSiteListEnableStatus(True)
        End If
    End Sub
    Private Sub rdoDisabled_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoDisabled.CheckedChanged
        If Not Me.QueryRunning AndAlso Me.rdoDisabled.Checked Then
            Me.EnableSiteSection(False)
            ' Handles pending window messages so the section redraws disabled before the save
            ' request starts.
            Application.DoEvents()
            Me.UpdateSiteListEnableStatus(False)
        End If
    End Sub
    Private Sub lbRestrcitedSites_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lbRestrcitedSites.KeyUp
        Try
            If e.KeyCode = Keys.Delete Then
                If Me.lbRestrcitedSites.SelectedItems IsNot Nothing AndAlso Me.lbRestrcitedSites.SelectedItems.Count > 0 Then
                    ' Copies the selection first, because each RemoveSite call refreshes the
                    ' binding and changes SelectedItems while it would still be in use.
                    Dim toRemoveList As New List(Of String)
                    For Each item As String In Me.lbRestrcitedSites.SelectedItems
                        toRemoveList.Add(item)
                    Next

                    Dim removed As Boolean = False
                    For Each item As String In toRemoveList
                        If Me.RemoveSite(item) Then
                            removed = True
                        End If
                    Next

                    ' Sends one save for the whole batch, and only if at least one selected site
                    ' was really found and removed.
                    If removed Then
                        Me.SaveRemoteHomeSettingInfo()
                    End If
                End If
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{8361AA30-F574-4DB8-9A08-3164115D6BA4}")
            Dim message As String = String.Format("Error occurred while saving modified site info to remote server.{0}{0}Error: {1}", vbCrLf, ex.Message)
            Me.ShowSimpleErrorMessage(message)
        End Try
    End Sub
    Private Sub txtAddSite_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtAddSite.KeyPress
        Try
            ' Enter in the text box works like the Add button.
            If e.KeyChar = ControlChars.Cr Then
                If Me.AddSite(txtAddSite.Text) Then
                    txtAddSite.Text = String.Empty
                    Me.SaveRemoteHomeSettingInfo()
                End If
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{2FC72332-1444-4E02-8EEF-AA1495D0598F}")
            Dim message As String = String.Format("Error occurred while saving modified site info to remote server.{0}{0}Error: {1}", vbCrLf, ex.Message)
            Me.ShowSimpleErrorMessage(message)
        End Try
    End Sub
    Private Sub btnAddSite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddSite.Click
        Try
            If Me.AddSite(txtAddSite.Text) Then
                txtAddSite.Text = String.Empty
                Me.SaveRemoteHomeSettingInfo()
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{14BCC3DC-0701-4DAD-9157-0757AE1FA3CA}")
            Dim message As String = String.Format("Error occurred while saving modified site info to remote server.{0}{0}Error: {1}", vbCrLf, ex.Message)
            Me.ShowSimpleErrorMessage(message)
        End Try
    End Sub
    ''' <summary>
    ''' Switches the text box, button and list between usable and greyed out together, and sets
    ''' matching colours.
    ''' </summary>
    Private Sub EnableSiteSection(ByVal enableSection As Boolean)
        CvUiUtil.UpdateControlEnableStatus(Me.txtAddSite, enableSection)
        CvUiUtil.UpdateControlEnableStatus(Me.btnAddSite, enableSection)
        CvUiUtil.UpdateControlEnableStatus(Me.lbRestrcitedSites, enableSection)
        If enableSection Then
            CvUiUtil.UpdateControlForeColor(Me.btnAddSite, UiCss.ActivatedTextFontColor)
            CvUiUtil.UpdateControlBackColor(Me.lbRestrcitedSites, UiCss.GrayOutBackColorLight)
        Else
            CvUiUtil.UpdateControlForeColor(Me.btnAddSite, UiCss.NormalTextFontColor)
            CvUiUtil.UpdateControlBackColor(Me.lbRestrcitedSites, UiCss.GrayOutBackColor)
        End If
    End Sub
    Private Sub UpdateSiteListEnableStatus(ByVal allowListEnabled As Boolean)
        ' Saves only on a real change. For example, if the flag is already True and the Enabled
        ' radio is checked again, nothing is sent.
        If CvAccountData.OnlineAccount.IsReferrerEnabled <> allowListEnabled Then
            CvAccountData.OnlineAccount.IsReferrerEnabled = allowListEnabled
            Me.SaveRemoteHomeSettingInfo()
        End If
    End Sub
    Private Function AddSite(ByVal newSite As String) As Boolean
        ' Null and empty text are rejected, as is a site already in the list. For example, adding
        ' "a.com" twice returns False the second time, so the text box is not cleared and no save
        ' is made.
        If Not String.IsNullOrEmpty(newSite) AndAlso Not CvAccountData.OnlineAccount.AllowedSites.Contains(newSite) Then
            CvAccountData.OnlineAccount.AllowedSites.Add(newSite)
            ' Refreshing the CurrencyManager for the bound collection makes the list box show the
            ' changed AllowedSites.
            CType(Me.lbRestrcitedSites.BindingContext.Item(Me.lbRestrcitedSites.DataSource), CurrencyManager).Refresh()
            Return True
        Else
            Return False
        End If
    End Function
    Private Function RemoveSite(ByVal existingSite As String) As Boolean
        If CvAccountData.OnlineAccount.AllowedSites.Contains(existingSite) Then
            ' Only the first matching entry is removed; the duplicate check in AddSite keeps
            ' entries unique.
            CvAccountData.OnlineAccount.AllowedSites.Remove(existingSite)
            CType(Me.lbRestrcitedSites.BindingContext.Item(Me.lbRestrcitedSites.DataSource), CurrencyManager).Refresh()
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub SaveRemoteHomeSettingInfo()
        Try
            ' If an update is already running, this request is dropped rather than queued. The
            ' change stays in AllowedSites, but no new save is started for it.
            If Not Me.UpdateRunning Then
                Me.StartUpdateAccountInfo(CvOnlineAccountInfoController.CommandOptions.SaveSettings)
            End If
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{A64C13AD-4173-4131-BAAA-12E670EF0652}")
            Dim message As String = String.Format("Unable to save website security settings.{0}{0}Error: {1}", vbCrLf, ex.Message)
            Me.ShowSimpleErrorMessage(message)
        End Try
    End Sub
End Class
