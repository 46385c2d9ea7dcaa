Imports System.Net
Imports HttpProxy
Imports Xunit
Imports ZalroNex

Namespace ZalroNexTests

    <Collection("ElvaRia registry")>
    Public Class ProxyValidatorTests

        ''' <summary>Runs the check against the test site (mapped by the proxy stand-in) and returns the events raised.</summary>
        Private Shared Function RunCheck(validator As ProxyValidator, ByRef aborted As ProxyEventArgs) As String
            Dim events As String = ""
            Dim abortedArgs As ProxyEventArgs = Nothing
            AddHandler validator.ProcessStarted, Sub(s, e) events &= "Started;"
            AddHandler validator.ProcessCompleted, Sub(s, e) events &= "Completed;"
            AddHandler validator.ProcessAborted, Sub(s, e)
                                                     events &= "Aborted;"
                                                     abortedArgs = e
                                                 End Sub
            Dim oldSite = ProxyValidator.DefaultTestSite
            Dim oldDefaultProxy = WebRequest.DefaultWebProxy
            Try
                ProxyValidator.DefaultTestSite = "http://www.testsite.example/"
                validator.Run()
            Finally
                ProxyValidator.DefaultTestSite = oldSite
                WebRequest.DefaultWebProxy = oldDefaultProxy
            End Try
            aborted = abortedArgs
            Return events
        End Function

        Private Shared Sub SeedLibraryProxy(reg As RegistryScope, proxy As HttpProxyServer, password As String)
            reg.SetLibrary("useProxyServer", 1)
            reg.SetLibrary("proxyAddress", "127.0.0.1")
            reg.SetLibrary("proxyPort", proxy.Port.ToString())
            reg.SetLibrary("ProxyUser", Encryption.SimpleEncrypt("jo"))
            reg.SetLibrary("ProxyPass", Encryption.SimpleEncrypt(password))
        End Sub

        <Fact>
        Public Sub LibraryProxyConnects()
            Using reg As New RegistryScope(), site = New LocalSite().Start(),
                  proxy = New HttpProxyServer() With {.RequiredUser = "jo", .RequiredPassword = "pw"}.Start()
                proxy.HostMap("www.testsite.example") = site.Endpoint
                SeedLibraryProxy(reg, proxy, "pw")
                Dim aborted As ProxyEventArgs = Nothing

                Assert.Equal("Started;Completed;", RunCheck(New ProxyValidator(), aborted))
                Assert.Contains(proxy.Requests, Function(r) r.StartsWith("GET http://www.testsite.example/"))
            End Using
        End Sub

        <Fact>
        Public Sub RejectedCredentialsAbortWith407WithoutBrowserRetry()
            Using reg As New RegistryScope(), site = New LocalSite().Start(),
                  proxy = New HttpProxyServer() With {.RequiredUser = "jo", .RequiredPassword = "pw"}.Start(),
                  ieProxy = New HttpProxyServer().Start()
                proxy.HostMap("www.testsite.example") = site.Endpoint
                ieProxy.HostMap("www.testsite.example") = site.Endpoint
                SeedLibraryProxy(reg, proxy, "wrong")
                WebRequest.DefaultWebProxy = New WebProxy(ieProxy.Address)
                Dim aborted As ProxyEventArgs = Nothing

                Assert.Equal("Started;Aborted;", RunCheck(New ProxyValidator(), aborted))
                Assert.Equal(HttpStatusCode.ProxyAuthenticationRequired, aborted.ConnectionStatus)
                Assert.Equal("The application cannot connect to the Internet using the supplied proxy server credentials.", aborted.Exception.Message)
                Assert.Empty(ieProxy.Requests)
            End Using
        End Sub

        <Fact>
        Public Sub OtherFailuresRetryWithBrowserProxy()
            Using reg As New RegistryScope(), site = New LocalSite().Start(), closed = New LocalSite().Start(),
                  proxy = New HttpProxyServer().Start(), ieProxy = New HttpProxyServer().Start()
                proxy.HostMap("www.testsite.example") = closed.Endpoint
                closed.Dispose()
                ieProxy.HostMap("www.testsite.example") = site.Endpoint
                SeedLibraryProxy(reg, proxy, "pw")
                Dim aborted As ProxyEventArgs = Nothing

                WebRequest.DefaultWebProxy = New WebProxy(ieProxy.Address)
                Assert.Equal("Started;Aborted;", RunCheck(New ProxyValidator(), aborted))
                Assert.StartsWith("The application cannot connect to the Internet using the supplied proxy settings. However, your current Internet Explorer proxy settings allow you", aborted.Exception.Message)

                ' Library proxy off: a direct try (the test site does not resolve here), then the browser proxy.
                reg.SetLibrary("useProxyServer", 0)
                WebRequest.DefaultWebProxy = New WebProxy(ieProxy.Address)
                Assert.Equal("Started;Aborted;", RunCheck(New ProxyValidator(), aborted))
                Assert.StartsWith("The application may require a proxy server to connect to the Internet. However, valid proxy settings", aborted.Exception.Message)
            End Using
        End Sub

        <Fact>
        Public Sub PredefinedProxyOnlyWhenLibraryProxyNotUsed()
            Using reg As New RegistryScope(), closed = New LocalSite().Start(), proxy = New HttpProxyServer().Start()
                proxy.HostMap("www.testsite.example") = closed.Endpoint
                closed.Dispose()
                Dim aborted As ProxyEventArgs = Nothing
                Dim validator As New ProxyValidator() With {.UseLibraryProxy = False, .PredefinedProxy = New WebProxy(proxy.Address)}

                Assert.Equal("Started;Aborted;", RunCheck(validator, aborted))
                Assert.Equal(HttpStatusCode.BadGateway, aborted.ConnectionStatus)
                Assert.Equal("Fail to connect to http://www.testsite.example/. Remote web service may not be available.", aborted.Exception.Message)
            End Using
        End Sub

    End Class

End Namespace
