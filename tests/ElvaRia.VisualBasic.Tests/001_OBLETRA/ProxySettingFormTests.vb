Imports System.Windows.Forms
Imports HttpProxy
Imports OBLETRA.Utility
Imports Xunit
Imports ZalroNex

Namespace OBLETRATests

    ''' <summary>The 24-7 proxy dialog under Xvfb: the registry for real, the test request through the proxy stand-in.</summary>
    <Collection("ElvaRia registry")>
    Public Class ProxySettingFormTests

        Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
            Return DirectCast(form.Controls.Find(name, True).Single(), T)
        End Function

        <Fact>
        Public Sub StoredProxyIsShownAndEditedValuesAreSaved()
            Using scope As New Scope247()
                Dim u = CV247Utility.Instance
                u.Write247RegistryValue("useProxyServer", "1")
                u.Write247RegistryValue("useAutoProxy", "0")
                u.Write247RegistryValue("proxyAddress", "proxy.school.example")
                u.Write247RegistryValue("proxyPort", "3128")
                u.Write247RegistryValue("proxyUser", Encryption.SimpleEncrypt("jo"))
                u.Write247RegistryValue("proxyPass", Encryption.SimpleEncrypt("pw"))

                Using form As New ProxySettingForm(False)
                    form.Show()
                    Assert.True(Find(Of CheckBox)(form, "proxyServerCheckBox").Checked)
                    Assert.True(Find(Of RadioButton)(form, "manualProxySettingsRadioBtn").Checked)
                    Assert.Equal("proxy.school.example", Find(Of TextBox)(form, "proxyAddressTextBox").Text)
                    Assert.True(Find(Of CheckBox)(form, "proxyAuthenticationCheckBox").Checked)
                    Assert.Equal("jo", Find(Of TextBox)(form, "proxyUserNameTextBox").Text)

                    Find(Of TextBox)(form, "proxyPortTextBox").Text = "8080"
                    Find(Of TextBox)(form, "proxyUserNameTextBox").Text = "sam"
                    Find(Of Button)(form, "btnApply").PerformClick()
                End Using

                Assert.Equal("8080", u.Read247RegistryValueByKey("proxyPort"))
                Assert.Equal("sam", Encryption.SimpleDecrypt(DirectCast(u.Read247RegistryValueByKey("proxyUser"), Byte())).Trim())
                Assert.Equal("1", u.Read247RegistryValueByKey("useProxyServer"))
            End Using
        End Sub

        <Fact>
        Public Sub TestConnectionRequestsTheCountryTestSiteThroughTheManualProxy()
            Using scope As New Scope247(61), site = New LocalSite().Start(), proxy = New HttpProxyServer().Start()
                proxy.HostMap("au.vendor.example") = site.Endpoint
                Dim u = CV247Utility.Instance
                u.Write247RegistryValue("useProxyServer", "1")
                u.Write247RegistryValue("proxyAddress", "127.0.0.1/")
                u.Write247RegistryValue("proxyPort", proxy.Port.ToString())

                Using form As New ProxySettingForm(False)
                    form.Show()
                    ' The result comes in a message box; close it once it is up.
                    Dim closer As New Timer With {.Interval = 200}
                    AddHandler closer.Tick, Sub()
                                                For Each open As Form In Application.OpenForms.Cast(Of Form).ToList()
                                                    If open IsNot form Then open.Close()
                                                Next
                                            End Sub
                    closer.Start()
                    Find(Of Button)(form, "btnTestConnection").PerformClick()
                    closer.Stop()
                End Using

                Assert.Contains(proxy.Requests, Function(r) r.StartsWith("GET http://au.vendor.example/ "))
            End Using
        End Sub

    End Class

End Namespace
