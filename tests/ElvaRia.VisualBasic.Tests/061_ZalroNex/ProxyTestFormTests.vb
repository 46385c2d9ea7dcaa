Imports System.Net
Imports System.Windows.Forms
Imports HttpProxy
Imports Xunit
Imports ZalroNex

Namespace ZalroNexTests

    ''' <summary>The Proxy Test form under Xvfb, against the proxy stand-in and local sites for the remote hosts.</summary>
    <Collection("ElvaRia registry")>
    Public Class ProxyTestFormTests

        Private Shared Function Run(seed As Action(Of ProxyTest), buttonName As String) As String
            Using form As New ProxyTest()
                form.Show()
                seed(form)
                Dim button = form.Controls(buttonName)
                button.Visible = True
                CType(button, Button).PerformClick()
                Return form.Controls("resultTextBox").Text
            End Using
        End Function

        <Fact>
        Public Sub TargetUrlTestsConfiguredProxyInternetExplorerAndNoProxy()
            Using reg As New RegistryScope(), site = New LocalSite() With {.ContentType = "text/html"}.Start(), proxy = New HttpProxyServer().Start()
                proxy.HostMap("www.target.example") = site.Endpoint
                reg.SetLibrary("useProxyServer", 1)
                reg.SetLibrary("proxyAddress", "http://127.0.0.1")
                reg.SetLibrary("proxyPort", proxy.Port.ToString())
                Dim oldDefaultProxy = WebRequest.DefaultWebProxy
                WebRequest.DefaultWebProxy = New WebProxy(proxy.Address)
                Try
                    Dim lines = Run(Sub(f) f.Controls("destinationURLTextBox").Text = "http://www.target.example/", "testProxyButton").Split({Environment.NewLine}, StringSplitOptions.None)

                    Assert.Equal("Manual Proxy setting detected", lines(1))
                    Assert.Equal("Successfully contacted proxy server : http://127.0.0.1:" & proxy.Port, lines(2))
                    Assert.Equal("Target URL was successfully contacted, returned Content-type: text/html", lines(5))
                    Assert.Equal({"Testing Internet Explorer settings", "Target URL was successfully contacted, returned Content-type: text/html"}, {lines(7), lines(8)})
                    Assert.Equal("Testing no proxy", lines(10))
                    Assert.NotEqual("Target URL was successfully contacted, returned Content-type: text/html", lines(11))
                Finally
                    WebRequest.DefaultWebProxy = oldDefaultProxy
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub QuickTestMakesOneRequestThroughConfiguredProxy()
            Using reg As New RegistryScope(), site = New LocalSite().Start(),
                  proxy = New HttpProxyServer() With {.RequiredUser = "jo", .RequiredPassword = "pw"}.Start()
                proxy.HostMap("www.target.example") = site.Endpoint
                reg.SetLibrary("School Name", "Test School")
                reg.SetLibrary("License Key", "not-a-key")
                reg.SetLibrary("proxyAddress", "127.0.0.1")
                reg.SetLibrary("proxyPort", proxy.Port.ToString())
                reg.SetLibrary("proxyUserName", "jo")
                reg.SetLibrary("proxyPassword", "pw")

                Dim text = Run(Sub(f) f.Controls("destinationURLTextBox").Text = "http://www.target.example/", "quickTestButton")

                Assert.Equal("Using proxy server to connect to http://www.target.example/" & Environment.NewLine &
                             "Target URL was successfully contacted, returned Content-type: text/plain" & Environment.NewLine, text)
                Assert.Single(proxy.Requests)
            End Using
        End Sub

        <Fact>
        Public Sub ExchangeModePostsTestAndExpectsOk()
            Using reg As New RegistryScope(), okSite = New LocalSite() With {.Body = "OK"}.Start(), otherSite = New LocalSite() With {.Body = "NO"}.Start(),
                  proxy = New HttpProxyServer().Start()
                proxy.HostMap("exchange-au.videolibrary.example") = okSite.Endpoint
                proxy.HostMap("exchange-uk.videolibrary.example") = okSite.Endpoint
                proxy.HostMap("exchange-nz.videolibrary.example") = otherSite.Endpoint
                reg.SetLibrary("proxyAddress", "127.0.0.1")
                reg.SetLibrary("proxyPort", proxy.Port.ToString())

                Dim lines = Run(Sub(f) CType(f.Controls("exchangePostRadioBtn"), RadioButton).Checked = True, "testProxyButton").Split({vbCrLf, Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

                Assert.Equal({"Using proxy server to connect to http://exchange-au.videolibrary.example",
                              "Target URL was successfully contacted, returned Content-type: text/plain",
                              "Using proxy server to connect to http://exchange-uk.videolibrary.example",
                              "Target URL was successfully contacted, returned Content-type: text/plain",
                              "Using proxy server to connect to http://exchange-nz.videolibrary.example",
                              "Target URL was contacted but returned something not expected: NO"}, lines)
                Assert.Equal({"POST", "TEST"}, {okSite.LastMethod, okSite.LastBody})
            End Using
        End Sub

    End Class

End Namespace
