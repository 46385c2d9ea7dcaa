Imports System.Windows.Forms
Imports ElvaRia.Stubs.Online
Imports ElvaRia.Upload.Manager
Imports Xunit

Namespace UploadManager

    ''' <summary>
    ''' Summary's account portal button with auto login, against the online stand-in's SOAP Login. Mono 6.8
    ''' often starts no browser for a URL (its Process.Start throws "Cannot find the specified file"); then the
    ''' portal start shows as the panel's own launch error naming the portal site.
    ''' </summary>
    <Collection("ElvaRia registry")>
    Public Class PortalLoginTests

        ''' <summary>Clicks the portal button as user/password; gives the text of the message box it showed (Nothing when none).</summary>
        Private Shared Function ClickPortal(data As OnlineData, user As String, password As String) As String
            Dim text As String = Nothing
            CvAccountData.OnlineAccount.UserName = user
            CvAccountData.OnlineAccount.Password = password
            UiCss.EnableAutoLogin = True
            Try
                Using online As New OnlineStandIn(data, OnlineStandIn.FreePort()), panel As New ElvaRiaOnlineLoginPanel(), timer As New Timer() With {.Interval = 100}
                    ElvaRia.Upload.Manager.My.MySettings.Default("HomeManager_ElvaRiaOnline_ElvaRiaOnlineService") = online.BaseUri & "OnlineService.svc"
                    ElvaRia.Upload.Manager.My.MySettings.Default("RemoteLoginUrl") = online.BaseUri & "LogOnToManager"
                    AddHandler timer.Tick, Sub()
                                               For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                                   text = CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                                                   f.Close()
                                               Next
                                           End Sub
                    timer.Start()
                    Dim button = panel.Controls.Find("btnLogin", True).Single()
                    GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
                End Using
            Finally
                UiCss.EnableAutoLogin = False
            End Try
            Return text
        End Function

        <Fact>
        Public Sub SuccessfulLoginOpensThePortalWithItsToken()
            Dim data As New OnlineData()
            data.Users("ann") = "pw1"
            Dim message = ClickPortal(data, "ann", "pw1")
            Assert.Equal("ann", data.PortalTokens.Values.Single())
            ' Where Mono cannot start the browser, the panel's own launch error names the portal site.
            Assert.True(message Is Nothing OrElse message.Contains("Site: " & ElvaRia.Upload.Manager.My.MySettings.Default.RemoteLoginUrl), message)
        End Sub

        <Fact>
        Public Sub FailedLoginOpensNothing()
            Dim data As New OnlineData()
            data.Users("ann") = "pw1"
            Assert.Null(ClickPortal(data, "ann", "wrong"))
            Assert.Empty(data.PortalTokens)
        End Sub

    End Class

End Namespace
