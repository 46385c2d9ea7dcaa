Imports System.IO
Imports System.Net
Imports HttpProxy
Imports Microsoft.Win32
Imports Xunit
Imports ZalroNex

Namespace ZalroNexTests

    <Collection("ElvaRia registry")>
    Public Class ZalroNexObjectTests

        Private Shared Function Fetch(url As String, proxy As IWebProxy) As String
            Dim request = WebRequest.Create(url)
            request.Proxy = proxy
            request.Timeout = 10000
            Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Function

        <Fact>
        Public Sub LibraryProxyFromRegistryReachesSiteThroughAuthenticatingProxy()
            Using reg As New RegistryScope(), site = New LocalSite() With {.Body = "hello"}.Start(),
                  proxy = New HttpProxyServer() With {.RequiredUser = "CORP\jo", .RequiredPassword = "pw"}.Start()
                proxy.HostMap("www.site.example") = site.Endpoint
                reg.SetLibrary("proxyAddress", "127.0.0.1/")
                reg.SetLibrary("proxyPort", proxy.Port.ToString())
                reg.SetLibrary("proxyUserName", "plain")
                reg.SetLibrary("proxyPassword", "plainpw")
                reg.SetLibrary("ProxyUser", Encryption.SimpleEncrypt("CORP\jo"))
                reg.SetLibrary("ProxyPass", Encryption.SimpleEncrypt("pw"))

                Dim libraryProxy = CType(ZalroNexObject.GetElvaRiaLibraryProxy(False), WebProxy)

                Assert.Equal(New Uri("http://127.0.0.1:" & proxy.Port & "/"), libraryProxy.Address)
                Dim credential = libraryProxy.Credentials.GetCredential(libraryProxy.Address, "Basic")
                Assert.Equal({"CORP", "jo", "pw"}, {credential.Domain, credential.UserName, credential.Password})
                Assert.Equal("hello", Fetch("http://www.site.example/", libraryProxy))
            End Using
        End Sub

        <Fact>
        Public Sub Proxy247FromRegistryTrimsHostAndUsesPlainCredentials()
            Using reg As New RegistryScope()
                reg.Set247("proxyAddress", "proxy.local\")
                reg.Set247("proxyPort", "3128")
                reg.Set247("proxyUserName", "SCHOOL\ann")
                reg.Set247("proxyPassword", "secret ")

                Dim proxy247 = CType(ZalroNexObject.Get247Proxy(True), WebProxy)

                Assert.Equal(New Uri("http://proxy.local:3128/"), proxy247.Address)
                Assert.True(proxy247.BypassProxyOnLocal)
                Dim credential = proxy247.Credentials.GetCredential(proxy247.Address, "Basic")
                Assert.Equal({"SCHOOL", "ann", "secret"}, {credential.Domain, credential.UserName, credential.Password})
            End Using
        End Sub

        <Fact>
        Public Sub MissingPortOrKeyGivesCannotAccessMessage()
            Using reg As New RegistryScope()
                reg.SetLibrary("proxyAddress", "proxy.local")
                Dim ex = Assert.ThrowsAny(Of Exception)(Function() ZalroNexObject.GetElvaRiaLibraryProxy(True))
                Assert.Equal("Cannot access ElvaRia Publisher proxy registry keys : The proxy port registry key is missing, please re-apply the proxy settings in ElvaRia Publisher", ex.Message)

                ex = Assert.ThrowsAny(Of Exception)(Function() ZalroNexObject.Get247Proxy(True))
                Assert.StartsWith("Cannot access ElvaRia 24-7 proxy registry keys : ", ex.Message)
            End Using
        End Sub

        <Fact>
        Public Sub EncryptedCredentialsWinOnlyWhenNonEmpty()
            Using reg As New RegistryScope()
                reg.SetLibrary("proxyAddress", "proxy.local")
                reg.SetLibrary("proxyPort", "8080")
                reg.SetLibrary("proxyUserName", "plainuser")
                reg.SetLibrary("proxyPassword", "plainpw")
                reg.SetLibrary("ProxyUser", New Byte() {}, RegistryValueKind.Binary)
                reg.SetLibrary("ProxyPass", Encryption.SimpleEncrypt("cryptpw"))

                Dim credential = ZalroNexObject.GetCredentialsFromRegistry()

                Assert.Equal("plainuser", credential.UserName)
                Assert.Equal("cryptpw", credential.Password)
            End Using
        End Sub

        <Fact>
        Public Sub SettingsWrittenEncryptedReadBackAsAsciiAndAuthorisationHeader()
            Using reg As New RegistryScope()
                reg.SetLibrary("proxyUserName", "plain")
                ZalroNexObject.SetElvaRiaLibraryProxySettings(" proxy.local ", "8080", "jürgen", "pw", True)

                Assert.True(ZalroNexObject.IsElvaRiaLibraryProxyEnabled())
                Assert.Equal("proxy.local:8080", ZalroNexObject.GetElvaRiaLibraryProxyAddress(True))
                Assert.Equal("j?rgen", ZalroNexObject.GetCredentialsFromRegistry().UserName)
                Assert.Equal("Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("j?rgen:pw")), ZalroNexObject.GetProxyAuthorisationHeader())

                ZalroNexObject.DisableElvaRiaLibraryProxySettings("", "", "", "", True)
                Assert.False(ZalroNexObject.IsElvaRiaLibraryProxyEnabled())
                Assert.Equal("proxy.local:8080", ZalroNexObject.GetElvaRiaLibraryProxyAddress(True))
            End Using
        End Sub

        <Fact>
        Public Sub AuthorisationHeaderFromSettingsSavedWithoutPlainUserName()
            Using reg As New RegistryScope()
                ZalroNexObject.SetElvaRiaLibraryProxySettings("proxy.local", "8080", "jo", "pw", True)

                Assert.Equal("Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("jo:pw")), ZalroNexObject.GetProxyAuthorisationHeader())
            End Using
        End Sub

        <Fact>
        Public Sub ProxyObjectExSettingsReadBack()
            Using reg As New RegistryScope()
                Dim settings As New ZalroNexObjectEx()
                Assert.True(settings.IsProxyBypassOnLocal())
                Assert.False(settings.IsLibraryProxyEnabled())

                settings.SetLibraryProxyEnableStatus(True)
                settings.SetLibraryProxyHost("http://proxy.local/")
                settings.SetLibraryProxyPort("8080")
                settings.SetAutoConfiguredProxyEnabledStatus(True)
                settings.SetAutoConfiguredScriptFilePath("http://wpad.local/proxy.pac")
                settings.SetProxyBypassOnLocalStatus(False)

                Assert.True(settings.IsLibraryProxyEnabled())
                Assert.Equal("http://proxy.local", settings.GetLibraryProxyHost())
                Assert.Equal("8080", settings.GetLibraryProxyPort())
                Assert.True(settings.IsAutoConfiguratedProxyEnabled())
                Assert.Equal("http://wpad.local/proxy.pac", settings.GetAutoConfiguredScriptFilePath())
                Assert.False(settings.IsProxyBypassOnLocal())
                Assert.True(ZalroNexObject.IsElvaRiaLibraryProxyEnabled())
                Assert.Equal(ProxyType.AutoProxy, ZalroNexObject.GetElvaRiaLibraryProxyType())

                reg.SetLibrary("ProxyUser", Encryption.SimpleEncrypt("CORP\jo"))
                reg.SetLibrary("ProxyPass", Encryption.SimpleEncrypt("pw"))
                Dim manual = CType(settings.GetLibraryProxy(), WebProxy)
                Assert.Equal(New Uri("http://proxy.local:8080/"), manual.Address)
                Assert.False(manual.BypassProxyOnLocal)
                Assert.Equal("CORP", manual.Credentials.GetCredential(manual.Address, "Basic").Domain)
            End Using
        End Sub

        <Fact>
        Public Sub CustomInternetExplorerAndEmptyProxies()
            Using site = New LocalSite() With {.Body = "custom"}.Start(), proxy = New HttpProxyServer().Start()
                proxy.HostMap("www.custom.example") = site.Endpoint

                Dim custom = ZalroNexObject.GetCustomProxy("127.0.0.1:" & proxy.Port, "DOM\u", " p ", True)
                Assert.Equal("custom", Fetch("http://www.custom.example/", custom))
                Dim credential = custom.Credentials.GetCredential(New Uri("http://www.custom.example/"), "Basic")
                Assert.Equal({"DOM", "u", "p"}, {credential.Domain, credential.UserName, credential.Password})

                Assert.Same(WebRequest.DefaultWebProxy, ZalroNexObject.GetInternetExplorerProxy())
                Assert.Null(ZalroNexObject.GetEmptyProxy())
                Assert.Null(CType(New ZalroNexObjectEx().GetEmptyProxy(), WebProxy).Address)
            End Using
        End Sub

        <Fact>
        Public Sub InternetExplorerSettingsFromCurrentUserKey()
            Const ieKeyPath As String = "SOFTWARE\\Microsoft\\windows\\CurrentVersion\\Internet Settings"
            Dim setIe = Sub(name As String, value As Object)
                            Using ieKey = Registry.CurrentUser.CreateSubKey(ieKeyPath)
                                If value Is Nothing Then ieKey.DeleteValue(name, False) Else ieKey.SetValue(name, value)
                            End Using
                        End Sub
            Dim oldValues As Object()
            Using ieKey = Registry.CurrentUser.CreateSubKey(ieKeyPath)
                oldValues = {ieKey.GetValue("ProxyEnable"), ieKey.GetValue("AutoConfigURL")}
            End Using
            Try
                setIe("ProxyEnable", 1)
                setIe("AutoConfigURL", "")
                Assert.True(ZalroNexObject.IsIEProxySettingEnabled())
                Assert.False(ZalroNexObject.IsIEAutoProxySettingEnabled())
                setIe("AutoConfigURL", "http://wpad.local/proxy.pac")
                Assert.True(New ZalroNexObjectEx().IsIEAutoProxySettingEnabled())
            Finally
                setIe("ProxyEnable", oldValues(0))
                setIe("AutoConfigURL", oldValues(1))
            End Try
        End Sub

        <Fact>
        Public Sub AutoProxyNeedsScriptAndPassesOnWinHttpAbsence()
            Using reg As New RegistryScope()
                Dim settings As New ZalroNexObjectEx()
                Assert.Throws(Of ArgumentException)(Function() settings.GetAutoConfiguratedProxy())

                ' winhttp.dll cannot be had here: the first WinHttpOpen fails and the callers pass it on.
                settings.SetAutoConfiguredScriptFilePath("http://wpad.local/proxy.pac")
                Assert.Throws(Of DllNotFoundException)(Function() settings.GetAutoConfiguratedProxy())
                Assert.Throws(Of DllNotFoundException)(Function() ZalroNexObject.GetAutoProxy("http://wpad.local/proxy.pac", True))
            End Using
        End Sub

        <Fact>
        Public Sub WinHttpErrorText()
            Assert.Equal("proxy for the specified URL cannot be located.", WinHttpErrors.GetErrorMessage(WinHttpErrors.ERROR_WINHTTP_AUTO_PROXY_SERVICE_ERROR))
            Assert.Equal("(unknown error)", WinHttpErrors.GetErrorMessage(0))
        End Sub

    End Class

End Namespace
