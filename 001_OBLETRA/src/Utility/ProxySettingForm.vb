' Loads the proxy settings stored through CV247Utility into this dialog, lets the user edit them,
' checks them and writes them back, and can test a connection through the entered proxy. The Load
' handler reads each registry value on its own, with a fallback, and sets the checked and enabled
' states of the controls. The CheckedChanged and TextChanged handlers keep those states consistent
' and turn Apply on to mark unsaved edits. OK and Apply both go through ApplyChanges, which checks
' every field before it writes anything. The recording flag passed to the constructor locks the
' connection group and all three buttons.
Imports ZalroNex

Namespace Utility
Public Class ProxySettingForm

  Private appPath As String = Application.StartupPath & "\"

  ''' <summary>
  ''' Optional sink for Log; while it is Nothing, errors caught in ApplyChanges are shown to the
  ''' user but not logged.
  ''' </summary>
  Public Property Logger As TextWriterTraceListener = Nothing
  ''' <summary>
  ''' Set once by the constructor and read by Load, OK and Apply; when True, the form only displays
  ''' the settings and cannot save them.
  ''' </summary>
  Private _Is247DeviceRecording As Boolean = False
  Private Property Is247DeviceRecording As Boolean
    Get
      Return _Is247DeviceRecording
    End Get
    Set(value As Boolean)
      _Is247DeviceRecording = value
    End Set
  End Property

  Public Sub New(isRecording As Boolean)
    MyBase.New()
    Me.InitializeComponent()
    ' The flag is only stored here; it takes effect in the Load handler, after the controls exist.
    Is247DeviceRecording = isRecording
  End Sub

  Private Sub ServerOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    ' Batches the many control changes below into one layout pass, ended by ResumeLayout further
    ' down.
    Me.SuspendLayout()

    'Proxy
    Dim UseProxyServer As Boolean
    Dim proxyAddress As String = ""
    Dim proxyPort As String = ""
    Dim proxyUser As String = ""
    Dim proxyPass As String = ""
    Dim useAutoProxy As Boolean
    Dim autoProxyAddress As String = ""

    Try
      ' Only the exact string "1" turns the proxy on; any other value, or an exception from the
      ' read, leaves it off.
      UseProxyServer = If(CStr(CV247Utility.Instance.Read247RegistryValueByKey("useProxyServer")) = "1", True, False)
    Catch ex As Exception
      UseProxyServer = False
    End Try


    Try
      proxyAddress = CV247Utility.Instance.Read247RegistryValueByKey("proxyAddress")
    Catch ex As Exception
      proxyAddress = ""
    End Try

    Try
      proxyPort = CV247Utility.Instance.Read247RegistryValueByKey("proxyPort")
    Catch ex As Exception
      ' The "0" fallback applies only when the read throws, not when it returns an empty value.
      proxyPort = "0"
    End Try

    ' Credentials are stored as encrypted byte arrays; if the stored value is not a Byte() the
    ' cast throws and the name falls back to empty.
    Try
      'Converting back to "string"

      Dim encryptedProxyUser As Byte() = CType(CV247Utility.Instance.Read247RegistryValueByKey("proxyUser"), Byte())
      If IsNothing(encryptedProxyUser) = False Then
        proxyUser = Encryption.SimpleDecrypt(encryptedProxyUser).Trim()
      End If

    Catch ex As Exception
      proxyUser = ""
    End Try

    Try
      'Converting back to "string" 
      Dim encryptedProxyPass As Byte() = CType(CV247Utility.Instance.Read247RegistryValueByKey("proxyPass"), Byte())
      If IsNothing(encryptedProxyPass) = False Then
        proxyPass = Encryption.SimpleDecrypt(encryptedProxyPass).Trim()
      End If
    Catch ex As Exception
      proxyPass = ""
    End Try

    Try
      useAutoProxy = If(CStr(CV247Utility.Instance.Read247RegistryValueByKey("useAutoProxy")) = "1", True, False)
    Catch ex As Exception
      useAutoProxy = False
    End Try

    Try
      autoProxyAddress = CV247Utility.Instance.Read247RegistryValueByKey("autoProxyAddress")
    Catch ex As Exception
      autoProxyAddress = ""
    End Try

    ' Setting proxyServerCheckBox.Checked fires its handler, which forces the Manual radio on, so
    ' in the auto branch the auto radio must be set after the checkbox or it would be overridden.
    If UseProxyServer = True Then
      If useAutoProxy = True Then
        proxyServerCheckBox.Checked = True
        automaticScriptConfigurationRadioBtn.Checked = True
        autoProxyTxtBox.Text = autoProxyAddress
      Else
        manualProxySettingsRadioBtn.Checked = True
        proxyServerCheckBox.Checked = True
        proxyAddressTextBox.Text = proxyAddress
        proxyAddressTextBox.Enabled = True
        proxyPortTextBox.Text = proxyPort
        proxyPortTextBox.Enabled = True
        proxyAuthenticationCheckBox.Enabled = True
        btnTestConnection.Enabled = True
      End If
    Else
      manualProxySettingsRadioBtn.Checked = False
      proxyServerCheckBox.Checked = False
      proxyAddressTextBox.Text = proxyAddress
      proxyAddressTextBox.Enabled = False
      proxyPortTextBox.Text = proxyPort
      proxyPortTextBox.Enabled = False
      proxyAuthenticationCheckBox.Enabled = False
      btnTestConnection.Enabled = False
      manualProxySettingsRadioBtn.Enabled = False
      autoProxyTxtBox.Enabled = False
      automaticScriptConfigurationRadioBtn.Enabled = False
    End If

    ' Authentication has no flag of its own and is inferred from a non-empty stored user name,
    ' e.g. a user of "" loads with the box unchecked.
    If proxyUser <> "" Then
      proxyAuthenticationCheckBox.Checked = True
      proxyUserNameTextBox.Text = proxyUser
      proxyPasswordTextBox.Text = proxyPass
    Else
      proxyAuthenticationCheckBox.Checked = False
      proxyUserNameTextBox.Text = ""
      proxyPasswordTextBox.Text = ""
    End If

    ' Every handler fired by the assignments above turns Apply on, so it is turned back off once
    ' loading is done.
    btnApply.Enabled = False

    Me.ResumeLayout()

    'Disable for 24-7 Devices (recording)
    gbConnection.Enabled = Not Is247DeviceRecording
    ' Because this uses the recording flag, Apply ends up enabled after Load whenever the device
    ' is not recording, even before any edit.
    btnOk.Enabled = Not Is247DeviceRecording
    btnApply.Enabled = Not Is247DeviceRecording
    btnCancel.Enabled = Not Is247DeviceRecording
  End Sub

  Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    Me.Close()
  End Sub

  Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
    ' OK saves only while Apply is enabled, meaning edits are pending; the dialog is not closed
    ' here.
    If Not Is247DeviceRecording AndAlso btnApply.Enabled = True Then
      ApplyChanges()
    End If
  End Sub

  ''' <summary>
  ''' Returns True once all values are written; returns False after showing a message when a check
  ''' fails, or when an exception is caught, and in the failed-check case nothing is written.
  ''' </summary>
  Private Function ApplyChanges() As Boolean
    Try

      Dim proxyEnabledOrDisabled As Boolean = False

      'Proxy
      If proxyServerCheckBox.Checked = True Then
        If manualProxySettingsRadioBtn.Checked = True Then
          If proxyAddressTextBox.Text.Trim.Equals(String.Empty) Then
            MsgBox("Proxy addres is empty!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, Me.Text)
            Return False
          End If
          ' The empty check runs first so the numeric check below always gets some text; e.g.
          ' "8080" passes and "80a" is rejected.
          If proxyPortTextBox.Text.Trim.Equals(String.Empty) Then
            MsgBox("Proxy port is empty!" & vbCrLf & vbCrLf, MsgBoxStyle.Exclamation, Me.Text)
            Return False
          End If
          'Checking proxy port number
          If CV247Utility.Instance.IsNumericValue(proxyPortTextBox.Text.Trim, Globalization.NumberStyles.Integer) = False Then
            MsgBox("Port numer is not a numeric value: " & vbCrLf & vbCrLf & proxyPortTextBox.Text, MsgBoxStyle.Exclamation, Me.Text)
            Return False
          End If
        Else
          ' In automatic mode only the script address is required; the manual address and port are
          ' not checked.
          If autoProxyTxtBox.Text.Trim.Equals(String.Empty) Then
            MsgBox("Automatic script configuration address is empty!", MsgBoxStyle.Exclamation, Me.Text)
            Return False
          End If
        End If
        ' Reached only when the mode-specific checks above have passed.
        proxyEnabledOrDisabled = True
      End If

      'Checking proxy user name and password
      If proxyAuthenticationCheckBox.Checked = False Then
        'Proxy turn off then change user & pass
        proxyUserNameTextBox.Text = ""
        ' Clearing the boxes here means the user and password saved below are empty, so the next
        ' Load leaves authentication unchecked.
        proxyPasswordTextBox.Text = ""
      Else
        ' Credentials are checked whenever the box is ticked, even if the proxy itself is off, so
        ' an empty name blocks saving a disabled proxy too.
        If proxyUserNameTextBox.Text.Trim.Equals(String.Empty) Then
          MsgBox("User name is empty!", MsgBoxStyle.Exclamation, Me.Text)
          Return False
        End If

        If proxyPasswordTextBox.Text.Trim.Equals(String.Empty) Then
          MsgBox("Password is empty!", MsgBoxStyle.Exclamation, Me.Text)
          Return False
        End If
      End If

      'Writing the info to registry
      'Using proxy server?
      CV247Utility.Instance.Write247RegistryValue("useProxyServer", If(proxyEnabledOrDisabled = True, "1", "0"))

      'Only if proxy is enabled write settings to registry
      If proxyEnabledOrDisabled = True Then
        ' When the proxy is disabled, only useProxyServer is written; the other keys keep their
        ' old values, which Load later shows in the disabled boxes.
        CV247Utility.Instance.Write247RegistryValue("proxyAddress", proxyAddressTextBox.Text.Trim)
        CV247Utility.Instance.Write247RegistryValue("proxyPort", proxyPortTextBox.Text.Trim)
        CV247Utility.Instance.Write247RegistryValue("proxyUser", Encryption.SimpleEncrypt(proxyUserNameTextBox.Text.Trim))
        CV247Utility.Instance.Write247RegistryValue("proxyPass", Encryption.SimpleEncrypt(proxyPasswordTextBox.Text.Trim))

        ' The manual address and port are written in both modes; in manual mode the stored
        ' autoProxyAddress is left as it was.
        If automaticScriptConfigurationRadioBtn.Checked = True Then
          CV247Utility.Instance.Write247RegistryValue("useAutoProxy", "1")
          CV247Utility.Instance.Write247RegistryValue("autoProxyAddress", autoProxyTxtBox.Text.Trim)
        Else
          CV247Utility.Instance.Write247RegistryValue("useAutoProxy", "0")
        End If

      End If

    Catch ex As Exception
      ' Keys written before the exception keep their new values, so a failure here can leave the
      ' stored settings partly updated.
      Log(ex.ToString())
      MsgBox("The proxy settings could not be saved:" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, Me.Text)
      Return False
    End Try

    Return True
  End Function


  Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
    ' Apply turns itself off only after a successful save, so its enabled state tracks whether
    ' edits are still pending.
    If Not Is247DeviceRecording AndAlso ApplyChanges() = True Then
      btnApply.Enabled = False
    End If
  End Sub

  Private Sub FormChange(ByVal sender As System.Object, ByVal e As System.EventArgs)
    btnApply.Enabled = True
  End Sub

  Private Sub proxyServerCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles proxyServerCheckBox.CheckedChanged
    If proxyServerCheckBox.Checked = True Then
      'Proxy turn on
      proxyAddressTextBox.Enabled = True
      proxyPortTextBox.Enabled = True
      proxyAuthenticationCheckBox.Enabled = True
      ' Turning the proxy on enables the user and password boxes only if authentication is already
      ' ticked.
      btnTestConnection.Enabled = True

      'Validating proxy user && pass

      If proxyAuthenticationCheckBox.Checked = True Then
        proxyUserNameTextBox.Enabled = True
        proxyPasswordTextBox.Enabled = True
      End If

      'Setting the Manual Proxy Settings to the user clicks 
      manualProxySettingsRadioBtn.Enabled = True
      ' Turning the proxy on always selects Manual, so switching it off and on again resets an
      ' automatic setup to manual.
      manualProxySettingsRadioBtn.Checked = True
      automaticScriptConfigurationRadioBtn.Enabled = True
    Else
      ' Turning the proxy off only disables the fields; their text is kept and, apart from the
      ' flag, is not saved.
      proxyAddressTextBox.Enabled = False
      proxyPortTextBox.Enabled = False
      proxyAuthenticationCheckBox.Enabled = False
      btnTestConnection.Enabled = False
      proxyUserNameTextBox.Enabled = False
      proxyPasswordTextBox.Enabled = False
      manualProxySettingsRadioBtn.Enabled = False
      automaticScriptConfigurationRadioBtn.Enabled = False
      autoProxyTxtBox.Enabled = False
    End If
    btnApply.Enabled = True
  End Sub

  Private Sub btnTestConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestConnection.Click

    ' Only the manual fields are checked, so the test does nothing when they are empty, even in
    ' automatic mode.
    If proxyAddressTextBox.Text = "" Or proxyPortTextBox.Text = "" Then Exit Sub

    ' Created outside the Try so the Finally below can abort it; the proxy is attached further
    ' down.
    Dim req As Net.WebRequest = Net.WebRequest.Create(CV247Utility.Instance.CVCultureInfo.TestURL)

    Dim rsp As Net.WebResponse = Nothing
    Try
      Dim address As String = proxyAddressTextBox.Text
      ' Strips one trailing slash and then one trailing backslash, e.g. "proxy.local/" becomes
      ' "proxy.local" and is later joined with the port as "proxy.local:8080".
      If address.EndsWith("/") Then
        address = address.Remove(address.LastIndexOf("/"), 1)
      End If
      If address.EndsWith("\") Then
        address = address.Remove(address.LastIndexOf("\"), 1)
      End If


      Dim userName As String = proxyUserNameTextBox.Text.Trim

      If automaticScriptConfigurationRadioBtn.Checked = True Then
        'Testing for the auto-proxy address
        Dim rspProxyAuto As Net.WebResponse = Nothing
        Try
          ' The script URL is first fetched directly, so an unreachable script fails before any
          ' proxy is built; the Catch rethrows to the outer handler and the Finally closes the
          ' response.
          rspProxyAuto = Net.WebRequest.Create(autoProxyTxtBox.Text).GetResponse()
        Catch ex As Exception
          Throw
        Finally
          If IsNothing(rspProxyAuto) = False Then
            rspProxyAuto.Close()
            rspProxyAuto = Nothing
          End If
        End Try

        Try
          If proxyAuthenticationCheckBox.Checked = True Then
            req.Proxy = ZalroNexObject.GetAutoProxy(autoProxyTxtBox.Text, userName, proxyPasswordTextBox.Text.Trim(), True)
          Else
            req.Proxy = ZalroNexObject.GetAutoProxy(autoProxyTxtBox.Text, True)
          End If
        Catch ex As Exception
          Throw
        End Try

      Else
        If proxyAuthenticationCheckBox.Checked = True Then
          ' The proxy endpoint is passed as address:port, built from the trimmed address and the
          ' raw port text.
          req.Proxy = ZalroNexObject.GetCustomProxy(address & ":" & proxyPortTextBox.Text, userName, proxyPasswordTextBox.Text.Trim(), True)
        Else
          req.Proxy = ZalroNexObject.GetCustomProxy(address & ":" & proxyPortTextBox.Text, True)
        End If
      End If


      ' Any failure to get a response, from the proxy or from the test URL, throws and goes to the
      ' Catch below.
      rsp = req.GetResponse
      Me.Cursor = Cursors.Default
      If automaticScriptConfigurationRadioBtn.Checked = True Then
        MsgBox("A proxy connection was successfully established to the following proxy server:" & vbCrLf & vbCrLf & autoProxyTxtBox.Text, MsgBoxStyle.Information,
                "ElvaRia Library")
      Else
        MsgBox("A proxy connection was successfully established to the following proxy server:" & vbCrLf & vbCrLf & proxyAddressTextBox.Text & ":" & proxyPortTextBox.Text, MsgBoxStyle.Information,
              "ElvaRia Library")
      End If

    Catch ex As Exception
      If automaticScriptConfigurationRadioBtn.Checked = True Then
        Me.Cursor = Cursors.Default
        ' In automatic mode the message is chosen by the exact exception message text; any other
        ' text is shown as it is.
        Select Case ex.Message
          Case "12166"
            MsgBox("A proxy response could not be obtained from the following proxy server:" & vbCrLf & vbCrLf & autoProxyTxtBox.Text & vbCrLf & vbCrLf & _
                     "Error Code : " & ex.Message & " , The specified address may not have a valid auto proxy script", MsgBoxStyle.Information, "ElvaRia Library")
          Case "12167"
            MsgBox("A proxy response could not be obtained from the following proxy server:" & vbCrLf & vbCrLf & autoProxyTxtBox.Text & vbCrLf & vbCrLf & _
                     "Error Code : " & ex.Message & " , Auto proxy script could not be downloaded", MsgBoxStyle.Information, "ElvaRia Library")
          Case Else
            MsgBox("A proxy response could not be obtained from the following proxy server:" & vbCrLf & vbCrLf & autoProxyTxtBox.Text & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Information, "ElvaRia Library")
        End Select
      Else
        If TypeOf (ex) Is Net.WebException Then
          Dim e3 As Net.WebException = DirectCast(ex, System.Net.WebException)
          If e3.Response IsNot Nothing Then
            ' Assumes the error response is an HttpWebResponse; a 407 status gets the
            ' authentication message and any other status is shown by its enum name.
            Select Case DirectCast(e3.Response, System.Net.HttpWebResponse).StatusCode
              Case Net.HttpStatusCode.ProxyAuthenticationRequired
                MsgBox("The specified proxy server requires authentication" & vbCrLf & vbCrLf & proxyAddressTextBox.Text & ":" & proxyPortTextBox.Text & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Information, "ElvaRia Library")
              Case Else
                MsgBox("A proxy response could not be obtained from the following proxy server:" & vbCrLf & vbCrLf & proxyAddressTextBox.Text & ":" & proxyPortTextBox.Text & vbCrLf & vbCrLf & DirectCast(e3.Response, System.Net.HttpWebResponse).StatusCode.ToString, MsgBoxStyle.Information, "ElvaRia Library")
            End Select
          Else
            MsgBox("A proxy response could not be obtained from the following proxy server:" & vbCrLf & vbCrLf & proxyAddressTextBox.Text & ":" & proxyPortTextBox.Text & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Information, "ElvaRia Library")
          End If
        Else
          Me.Cursor = Cursors.Default
          MsgBox("A proxy response could not be obtained from the following proxy server:" & vbCrLf & vbCrLf & proxyAddressTextBox.Text & ":" & proxyPortTextBox.Text & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Information, "ElvaRia Library")
        End If
      End If
      ' An error response (either mode) is closed once its status has been shown.
      If TypeOf (ex) Is Net.WebException AndAlso DirectCast(ex, Net.WebException).Response IsNot Nothing Then
        DirectCast(ex, Net.WebException).Response.Close()
      End If
    Finally
      ' Runs on success as well as failure: the request is aborted and a successful response is
      ' closed, so no connection stays open.
      If IsNothing(req) = False Then
        req.Abort()
      End If
      If IsNothing(rsp) = False Then
        rsp.Close()
        rsp = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' One handler serves the four manual text boxes; any edit marks the settings as unsaved.
  ''' </summary>
  Private Sub proxyTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles proxyUserNameTextBox.TextChanged, proxyPasswordTextBox.TextChanged, proxyAddressTextBox.TextChanged, proxyPortTextBox.TextChanged
    btnApply.Enabled = True
  End Sub

  Private Sub automaticScriptConfigurationRadioBtn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles automaticScriptConfigurationRadioBtn.CheckedChanged
    ' Checking one radio unchecks the other, so both handlers run; only the one being checked
    ' changes which fields are enabled.
    If automaticScriptConfigurationRadioBtn.Checked = True Then
      proxyAddressTextBox.Enabled = False
      proxyPortTextBox.Enabled = False
      autoProxyTxtBox.Enabled = True
    End If
    btnApply.Enabled = True
  End Sub

  Private Sub autoProxyTxtBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles autoProxyTxtBox.TextChanged
    btnApply.Enabled = True
  End Sub

  Private Sub proxyAuthenticationCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles proxyAuthenticationCheckBox.CheckedChanged
    ' The credential boxes can be edited only while both authentication and the proxy are on.
    If proxyAuthenticationCheckBox.Checked = True And proxyServerCheckBox.Checked = True Then
      proxyUserNameTextBox.Enabled = True
      proxyPasswordTextBox.Enabled = True
    Else
      proxyUserNameTextBox.Enabled = False
      proxyPasswordTextBox.Enabled = False
    End If
    btnApply.Enabled = True
  End Sub

  Private Sub manualProxySettingsRadioBtn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles manualProxySettingsRadioBtn.CheckedChanged
    If manualProxySettingsRadioBtn.Checked = True Then
      proxyAddressTextBox.Enabled = True
      proxyPortTextBox.Enabled = True
      autoProxyTxtBox.Enabled = False
    End If
    btnApply.Enabled = True
  End Sub

  ''' <summary>
  ''' Does nothing if either the message or Logger is Nothing; it flushes after each line so the
  ''' entry is written out right away.
  ''' </summary>
  Private Sub Log(ByVal msg As String)
    If IsNothing(msg) Then Exit Sub
    If IsNothing(Me.Logger) Then Exit Sub

    Me.Logger.WriteLine(msg)
    Me.Logger.Flush()
  End Sub

End Class
End Namespace
