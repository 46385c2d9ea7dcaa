' Reads and writes the library's proxy settings under one HKEY_LOCAL_MACHINE registry key and
' turns them into IWebProxy objects. Three sources are offered: a fixed host and port with stored
' credentials, a PAC script that WinHTTP evaluates for a destination URL, and the platform default
' proxy, with checks on the current user's Internet Settings. The class holds no fields, so the
' registry is where settings persist between calls. GetLibraryProxy and GetAutoConfiguratedProxy
' read the bypass-on-local flag and the credentials from it on every call. The matching Set
' methods must have stored a host and port, or a PAC path, first, or those builders throw. Stored
' credentials pass through SimpleEncrypt on the way in and SimpleDecrypt on the way out.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Every method opens and closes its own registry handle, so the only side effect of creating an
''' instance is the process-wide setting made in New.
''' </summary>
Public Class ZalroNexObjectEx

    ''' <summary>
    ''' All library values live under this key in HKEY_LOCAL_MACHINE: the enable flags, host, port,
    ''' PAC path, credentials and bypass flag. The Set methods therefore need rights to write there,
    ''' while the getters only read.
    ''' </summary>
    Private Const LIBRARY_REGISTRY_KEY_NAME As String = "SOFTWARE\\ElvaRia\\ElvaRia Library"
    ''' <summary>
    ''' Destination handed to the PAC script when the caller gives no site; the script's rules for
    ''' this URL decide which proxy is returned.
    ''' </summary>
    Private Const DEFAULT_AUTO_PROXY_SITE_ADDRESS As String = "http://www.elvaria.example/"

    Public Sub New()
        ' ServicePointManager.Expect100Continue is static, so this changes every later HTTP
        ' connection in the process, not just this instance's; CBool("0") evaluates to False,
        ' which is the argument passed.
        ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled(CBool("0"))
    End Sub


#Region "New functions that support auto script configured proxy server"

    ''' <summary>
    ''' Stores the flag as a DWORD, 1 for True and 0 for False; CreateSubKey makes the key if it is
    ''' absent, so this also works when nothing has been stored yet.
    ''' </summary>
    Public Sub SetAutoConfiguredProxyEnabledStatus(ByVal blEnabled As Boolean)
        Dim intValue As Integer = 0

        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.CreateSubKey(LIBRARY_REGISTRY_KEY_NAME)

            If oRegKey IsNot Nothing Then
                If blEnabled Then intValue = 1 Else intValue = 0

                oRegKey.SetValue("useAutoProxy", intValue)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Any stored value above zero counts as enabled; a missing key or missing value yields the
    ''' default 0 and therefore False.
    ''' </summary>
    Public Function IsAutoConfiguratedProxyEnabled() As Boolean
        Dim blEnabled As Boolean = False

        Dim intValue As Integer = 0
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME, False)

            If oRegKey IsNot Nothing Then
                ' The Object returned by GetValue is converted to Integer implicitly, so a DWORD
                ' reads directly.
                intValue = oRegKey.GetValue("useAutoProxy", 0)
            End If

            If intValue > 0 Then blEnabled = True
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try

        Return blEnabled
    End Function
    ''' <summary>
    ''' Stores the PAC script location as given, with no trimming or validation; the four-argument
    ''' GetAutoConfiguratedProxy rejects it later only when it is empty.
    ''' </summary>
    Public Sub SetAutoConfiguredScriptFilePath(ByVal lpStrAutoConfigScriptPath As String)
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.CreateSubKey(LIBRARY_REGISTRY_KEY_NAME)

            If oRegKey IsNot Nothing Then
                oRegKey.SetValue("autoProxyAddress", lpStrAutoConfigScriptPath)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' When the key exists but the value does not, the String.Empty default is returned instead of
    ''' Nothing; the four-argument GetAutoConfiguratedProxy throws ArgumentException for either
    ''' result.
    ''' </summary>
    Public Function GetAutoConfiguredScriptFilePath() As String
        Dim strPath As String = Nothing 'If there is no such registry key, it simply return nothing 
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME, False)

            If oRegKey IsNot Nothing Then
                strPath = oRegKey.GetValue("autoProxyAddress", String.Empty)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try

        Return strPath
    End Function


    ''' <summary>
    ''' This function returns a webProxy object specified by a PAC URL
    ''' using credentials obtained from the registry. This URL will be used as "Default" that hep a web browser 
    ''' setup without a site to go.  
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAutoConfiguratedProxy() As IWebProxy
        ' Passing Nothing makes the chained overload fall back to the default site address.
        Return GetAutoConfiguratedProxy(Nothing)
    End Function
    ''' <summary>
    ''' This function returns a webProxy object specified by a PAC URL
    ''' using credentials obtained from the registry. This URL will be used as "Default" that hep a web browser 
    ''' setup without a site to go.  
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAutoConfiguratedProxy(lpStrAutoProxyDomainUrl As String) As IWebProxy
        Dim blByPassOnLocal As Boolean = True
        Dim strPacUri As String = Nothing
        Dim objCredentials As Net.NetworkCredential = Nothing

        ' All three inputs are read from the registry on each call, so changes made by the Set
        ' methods apply to the next proxy built; a missing PAC path surfaces as the
        ' ArgumentException thrown by the next overload.
        blByPassOnLocal = IsProxyBypassOnLocal()
        strPacUri = GetAutoConfiguredScriptFilePath()

        'Get credentials from registry
        objCredentials = GetLibraryNetworkCredentials()

        Return GetAutoConfiguratedProxy(strPacUri, blByPassOnLocal, lpStrAutoProxyDomainUrl, objCredentials)
    End Function

    ''' <summary>
    ''' This function returns a webproxy object from a PAC URI to a script in PAC format and auto configured per destination
    ''' </summary>
    ''' <param name="autoConfigScriptPath">to represent PAC URI</param>
    ''' <param name="autoProxyDomainUrl">to represent site/domain that need to get PAC script URI, it's like default url that hep web browser</param>
    ''' <param name="byPassOnLocal">can be used to control if proxy server is to be bypassed for local address</param>
    ''' <param name="credential">To represent network credential with UserName and Password</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAutoConfiguratedProxy(autoConfigScriptPath As String, byPassOnLocal As Boolean, autoProxyDomainUrl As String, credential As NetworkCredential) As IWebProxy

        ' Both Nothing and "" are rejected here, before any WinHTTP handle is opened.
        If autoConfigScriptPath Is Nothing OrElse autoConfigScriptPath.Length = 0 Then
            Throw New ArgumentException("No auto configure script is provided.")
        End If

        ' A caller passing "" gets the proxy the script assigns to the default site, not one
        ' chosen for any real destination.
        If autoProxyDomainUrl Is Nothing OrElse autoProxyDomainUrl.Length = 0 Then
            autoProxyDomainUrl = DEFAULT_AUTO_PROXY_SITE_ADDRESS
        End If

        ' The proxy string resolved by WinHTTP becomes the WebProxy address, and byPassOnLocal
        ' makes local addresses skip it.
        Dim proxy As IWebProxy = New WebProxy(GetAutoConfigScriptGeneratedUrl(autoProxyDomainUrl, autoConfigScriptPath), byPassOnLocal)
        ' Nothing leaves the WebProxy's credentials unset; GetLibraryNetworkCredentials returns
        ' Nothing only when the key cannot be opened.
        If credential IsNot Nothing Then proxy.Credentials = credential

        Return proxy
    End Function

    ''' <summary>
    ''' Asks WinHTTP to run the PAC script at PacURI for DestinationUrl and returns the proxy string
    ''' it selects. One WinHTTP session is opened per call and closed in Finally, whether the lookup
    ''' succeeds or throws.
    ''' </summary>
    Private Function GetAutoConfigScriptGeneratedUrl(DestinationUrl As String, PacURI As String) As String
        ' The agent name "User" is the only identifying value given; no proxy name or bypass list
        ' is passed to the session.
        Dim Proxy = Win32Api.WinHttpOpen("User", 0, IntPtr.Zero, IntPtr.Zero, 0)
        Dim ProxyOptions As New Win32Api.WINHTTP_AUTOPROXY_OPTIONS()
        ' The config-URL flag tells WinHTTP to fetch and evaluate the script named in
        ' lpszAutoConfigUrl.
        ProxyOptions.dwFlags = Win32Api.WINHTTP_AUTOPROXY_CONFIG_URL
        ProxyOptions.dwAutoDetectFlags = Win32Api.WINHTTP_AUTO_DETECT_TYPE_DHCP Or Win32Api.WINHTTP_AUTO_DETECT_TYPE_DNS_A
        ProxyOptions.lpszAutoConfigUrl = PacURI
        Dim ProxyInfo As New Win32Api.WINHTTP_PROXY_INFO()
        Try


            ' On failure the Win32 error is read straight after the call, before another call can
            ' overwrite it, and WinHttpErrors turns it into text for the message.
            If Not Win32Api.WinHttpGetProxyForUrl(Proxy, DestinationUrl, ProxyOptions, ProxyInfo) Then
                Dim err As Integer = Marshal.GetLastWin32Error()
                Dim msg As String = WinHttpErrors.GetErrorMessage(err)
                Throw New Exception($"Unable to get proxy url from automatic script configuration. {msg} (error code: {err})")
            End If
        Catch ex As Exception
            ' A lookup failure is written to the event log and then rethrown, so the caller
            ' never gets a WebProxy with no address.
            EventLog.WriteEntry("ZalroNex", ex.Message)
            Throw ex
        Finally
            Win32Api.WinHttpCloseHandle(Proxy)
        End Try
        ' Only lpszProxy is used; any bypass list returned in the same structure is not applied to
        ' the WebProxy.
        Return ProxyInfo.lpszProxy
    End Function
#End Region

#Region "New functions that support Library WebProxy"

    ''' <summary>
    ''' Written as 1 or 0 under useProxyServer, the same value the private save and disable methods
    ''' below set to 1 and 0.
    ''' </summary>
    Public Sub SetLibraryProxyEnableStatus(ByVal blEnabled As Boolean)
        Dim intValue As Integer = 0

        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.CreateSubKey(LIBRARY_REGISTRY_KEY_NAME)

            If oRegKey IsNot Nothing Then
                If blEnabled = True Then intValue = 1 Else intValue = 0

                oRegKey.SetValue("useProxyServer", intValue)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reads the value as Object and parses its text, so both a DWORD and a numeric string work; a
    ''' missing key, a missing value or non-numeric text returns False.
    ''' </summary>
    Public Function IsLibraryProxyEnabled() As Boolean
        Try
            Using oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME, False)
                If oRegKey IsNot Nothing Then
                    Dim lKeyValue As Integer = 0
                    Dim objValue As Object = oRegKey.GetValue("useProxyServer")

                    If objValue IsNot Nothing AndAlso Integer.TryParse(objValue.ToString, lKeyValue) Then
                        Return (lKeyValue > 0)
                    End If
                End If
            End Using

            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds a fixed proxy from the stored host and port. GetLibraryProxyAddress throws if either
    ''' is missing, so an incomplete registry fails here instead of producing a proxy with no
    ''' address. Bypass defaults to True when not stored.
    ''' </summary>
    Public Function GetLibraryProxy() As IWebProxy
        Dim blByPassOnLocal As Boolean = True

        Try
            blByPassOnLocal = IsProxyBypassOnLocal()

            Dim wbProxy As WebProxy = New WebProxy(GetLibraryProxyAddress(), blByPassOnLocal)
            wbProxy.Credentials = GetLibraryNetworkCredentials

            Return wbProxy
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Stores the host as given; trimming and trailing-slash removal happen on read in
    ''' GetLibraryProxyHost.
    ''' </summary>
    Public Sub SetLibraryProxyHost(ByVal lpStrProxyHost As String)
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.CreateSubKey(LIBRARY_REGISTRY_KEY_NAME)

            If oRegKey IsNot Nothing Then
                oRegKey.SetValue("proxyAddress", lpStrProxyHost)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Normalises the stored host by trimming whitespace, then removing at most one trailing "/"
    ''' and then at most one trailing "\". For example, " proxy.local/ " becomes "proxy.local",
    ''' while "proxy.local//" keeps one slash as "proxy.local/".
    ''' </summary>
    Public Function GetLibraryProxyHost() As String
        Dim strProxyServerHost As String = String.Empty
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME, False)

            If oRegKey IsNot Nothing Then
                ' CStr turns a non-string registry value into text, and the default turns a
                ' missing value into "".
                strProxyServerHost = CStr(oRegKey.GetValue("proxyAddress", String.Empty)).Trim()

                ' Length is an Integer used as a Boolean, so the block runs for any non-empty
                ' host.
                If strProxyServerHost.Length Then
                    If strProxyServerHost.EndsWith("/") Then
                        ' EndsWith guarantees that LastIndexOf finds the final character, so
                        ' exactly that one character is removed.
                        strProxyServerHost = strProxyServerHost.Remove(strProxyServerHost.LastIndexOf("/"), 1)
                    End If

                    If strProxyServerHost.EndsWith("\") Then
                        strProxyServerHost = strProxyServerHost.Remove(strProxyServerHost.LastIndexOf("\"), 1)
                    End If
                End If
            End If

            Return strProxyServerHost
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The port is kept as a string with no range or digit check and is joined to the host
    ''' unchanged when the address is built.
    ''' </summary>
    Public Sub SetLibraryProxyPort(ByVal lpStrProxyPort As String)
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.CreateSubKey(LIBRARY_REGISTRY_KEY_NAME)

            If oRegKey IsNot Nothing Then
                oRegKey.SetValue("proxyPort", lpStrProxyPort)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns the trimmed stored port, or "" when the key or the value is missing.
    ''' </summary>
    Public Function GetLibraryProxyPort() As String
        Dim strProxyPort As String = String.Empty
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME, False)

            If oRegKey IsNot Nothing Then
                strProxyPort = CStr(oRegKey.GetValue("proxyPort", String.Empty)).Trim()
            End If

            Return strProxyPort
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Joins host and port as "host:port"; host "proxy.local" and port "8080" give
    ''' "proxy.local:8080". The host is checked first, so a registry missing both reports the host
    ''' message.
    ''' </summary>
    Private Function GetLibraryProxyAddress() As String
        Dim proxyHost As String = String.Empty
        Dim proxyPort As String = String.Empty
        Dim proxyAddress As String = String.Empty

        Try
            proxyHost = GetLibraryProxyHost()

            If proxyHost.Length = 0 Then
                Throw New Exception("The proxy server address registry key is missing, please re-apply the proxy settings in ElvaRia Publisher")
            End If

            proxyPort = GetLibraryProxyPort()

            If proxyPort.Length = 0 Then
                Throw New Exception("The proxy port registry key is missing, please re-apply the proxy settings in ElvaRia Publisher")
            End If

            proxyAddress = String.Format("{0}:{1}", proxyHost, proxyPort)

            Return proxyAddress
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Prefers the binary ProxyUser and ProxyPass values and falls back to the plain proxyUserName
    ''' and proxyPassword strings. It returns Nothing only when the key cannot be opened; otherwise
    ''' it returns a credential that may hold empty strings.
    ''' </summary>
    Private Function GetLibraryNetworkCredentials() As Net.NetworkCredential
        Dim strProxyServerUser As String = String.Empty
        Dim strProxyServerPass As String = String.Empty
        Dim bytProxyServerUser As Byte() = Nothing
        Dim bytProxyServerPass As Byte() = Nothing
        Dim oRegKey As RegistryKey = Nothing
        Dim oNetworkCredentials As Net.NetworkCredential = Nothing

        Try
            oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME, False)

            If oRegKey IsNot Nothing Then
                ' ProxyUser and ProxyPass are expected as the binary values written by
                ' SimpleEncrypt in SetElvaRiaLibraryProxySettings.
                bytProxyServerUser = oRegKey.GetValue("ProxyUser")

                If bytProxyServerUser IsNot Nothing Then
                    strProxyServerUser = SimpleDecrypt(bytProxyServerUser)
                End If

                bytProxyServerPass = oRegKey.GetValue("ProxyPass")

                If bytProxyServerPass IsNot Nothing Then
                    strProxyServerPass = SimpleDecrypt(bytProxyServerPass)
                End If

                ' The fallback triggers only on an empty decoded user name and then replaces both
                ' user and password, so a decoded password is discarded whenever the user name
                ' decodes empty.
                If strProxyServerUser.Length = 0 Then
                    strProxyServerUser = oRegKey.GetValue("proxyUserName", String.Empty)
                    strProxyServerPass = oRegKey.GetValue("proxyPassword", String.Empty)
                End If

                oNetworkCredentials = GetNetworkCredential(strProxyServerUser, strProxyServerPass)
            End If

            Return oNetworkCredentials
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds a Basic proxy authorization value from the stored credentials: ASCII "user:password"
    ''' in Base64. User "bob" with password "pw" gives "Basic Ym9iOnB3". A domain split off by
    ''' GetNetworkCredential is not part of UserName, so it is left out.
    ''' </summary>
    Private Function GetLibraryProxyAuthorisationHeader() As String
        Dim strCredentials As String = String.Empty
        Dim strProxyAuthString As String = String.Empty
        Dim objNetworkCredentials As Net.NetworkCredential = Nothing

        Try
            objNetworkCredentials = GetLibraryNetworkCredentials()

            strCredentials = Convert.ToBase64String(Encoding.ASCII.GetBytes(String.Format("{0}:{1}", objNetworkCredentials.UserName, objNetworkCredentials.Password)))
            strProxyAuthString = String.Format("Basic {0}", strCredentials)

            Return strProxyAuthString
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Writes the whole fixed-proxy configuration at once and turns the proxy on. OpenSubKey with
    ''' writable True does not create the key, so nothing is stored when the key is absent.
    ''' </summary>
    Private Sub SetElvaRiaLibraryProxySettings(ByVal lpStrProxyAddress As String, _
                                                                    ByVal lpStrProxyPort As String, _
                                                                    ByVal lpStrProxyUsername As String, _
                                                                    ByVal lpStrProxyPassword As String, _
                                                                    ByVal blByPassOnLocal As Boolean)
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME, True)

            If oRegKey IsNot Nothing Then
                oRegKey.SetValue("useProxyServer", 1)
                oRegKey.SetValue("proxyAddress", lpStrProxyAddress.Trim())
                oRegKey.SetValue("proxyPort", lpStrProxyPort.Trim())
                ' User name and password are stored as encrypted byte arrays, the form
                ' GetLibraryNetworkCredentials tries before the plain-text values.
                oRegKey.SetValue("ProxyUser", SimpleEncrypt(lpStrProxyUsername.Trim()))
                oRegKey.SetValue("ProxyPass", SimpleEncrypt(lpStrProxyPassword.Trim()))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the enable flag, leaving host, port and credentials stored, so turning the flag
    ''' back on restores the previous proxy. Like the save method, it writes nothing when the key
    ''' does not already exist.
    ''' </summary>
    Private Sub DisableElvaRiaLibraryProxySettings(ByVal lpStrProxyAddress As String, _
                                                                    ByVal lpStrProxyPort As String, _
                                                                    ByVal lpStrProxyUsername As String, _
                                                                    ByVal lpStrProxyPassword As String, _
                                                                    ByVal blByPassOnLocal As Boolean)
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME, True)

            If oRegKey IsNot Nothing Then
                oRegKey.SetValue("useProxyServer", 0)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Sub
#End Region

#Region "New functions that support IE WebProxy"

    ''' <summary>
    ''' Returns WebRequest.DefaultWebProxy, the process-wide default proxy, with no settings of its
    ''' own applied.
    ''' </summary>
    Public Function GetInternetExplorerProxy() As IWebProxy
        Dim Test = Net.WebRequest.DefaultWebProxy

        Return Test
    End Function
    ''' <summary>
    ''' Attaches credentials to the default proxy from the overload above. Because that object is
    ''' the static default, the credentials also apply to other requests that use it. When there is
    ''' no default proxy, Nothing is returned.
    ''' </summary>
    Public Function GetInternetExplorerProxy(ByVal lpStrProxyUsername As String, _
                                                      ByVal lpStrProxyPassword As String, _
                                                      ByVal blBypassOnLocal As Boolean) As IWebProxy
        Dim objIEWebProxy As IWebProxy = Nothing

        Try
            objIEWebProxy = GetInternetExplorerProxy()

            If objIEWebProxy IsNot Nothing Then
                objIEWebProxy.Credentials = GetNetworkCredential(lpStrProxyUsername, lpStrProxyPassword)
            End If

            Return objIEWebProxy
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Looks only at AutoConfigURL in the current user's Internet Settings, and any non-empty value
    ''' counts as enabled. Unlike the library getters, every exception is swallowed and reported as
    ''' False.
    ''' </summary>
    Public Function IsIEAutoProxySettingEnabled() As Boolean
        Dim blEnabled As Boolean = False
        Dim strProxyServer As String = String.Empty
        Dim strAutoConfigUrl As String
        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\windows\\CurrentVersion\\Internet Settings", False)

            If oRegKey IsNot Nothing Then
                strAutoConfigUrl = oRegKey.GetValue("AutoConfigURL", String.Empty)

                'In some case, ProxyServer entry has been disappeared, but ProxyEnable exist, that's why only check secondary key
                If strAutoConfigUrl.Length > 0 Then blEnabled = True
            End If

            Return blEnabled
        Catch
            Return False
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads ProxyEnable from the same key, where any value above zero means enabled. A missing
    ''' key, a missing or non-numeric value, or any exception gives False.
    ''' </summary>
    Public Function IsIEProxySettingEnabled() As Boolean
        Try
            Using oRegKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\windows\\CurrentVersion\\Internet Settings", False)
                If oRegKey IsNot Nothing Then
                    Dim lKeyValue As Integer = 0
                    Dim objValue As Object = oRegKey.GetValue("ProxyEnable")

                    If objValue IsNot Nothing AndAlso Integer.TryParse(objValue.ToString, lKeyValue) Then
                        Return (lKeyValue > 0)
                    End If
                End If
            End Using

            Return False
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Other methods"

    ''' <summary>
    ''' A WebProxy with no address, so requests made through it go direct.
    ''' </summary>
    Public Function GetEmptyProxy() As IWebProxy
        Return New WebProxy()
    End Function
    ''' <summary>
    ''' Trims both inputs and splits the user name on "\". Exactly two parts become domain and user,
    ''' so "CORP\alice" gives domain "CORP" and user "alice". One part, or three or more, keeps the
    ''' whole trimmed string as the user name, and "\alice" gives an empty domain and so the
    ''' two-argument constructor.
    ''' </summary>
    Private Function GetNetworkCredential(ByVal lpStrUserName As String, ByVal lpStrPassword As String) As Net.NetworkCredential
        Dim strDomain As String = String.Empty
        Dim strUsers As String() = Nothing
        Dim objCredentials As Net.NetworkCredential = Nothing

        Try
            lpStrUserName = lpStrUserName.Trim()
            lpStrPassword = lpStrPassword.Trim()
            strUsers = lpStrUserName.Split("\"c)

            If strUsers.Length = 2 Then
                strDomain = strUsers(0).Trim()
                lpStrUserName = strUsers(1).Trim()
            End If

            If strDomain.Length > 0 Then
                objCredentials = New Net.NetworkCredential(lpStrUserName, lpStrPassword, strDomain)
            Else
                objCredentials = New Net.NetworkCredential(lpStrUserName, lpStrPassword)
            End If

            Return objCredentials
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "BypassOnLocal or not by default, this can be applied to any kind of WebProxy Object"
    ''' <summary>
    ''' Stored as DWORD 1 or 0 under ProxyBypassOnLocal and read back by IsProxyBypassOnLocal for
    ''' both the fixed and the PAC proxy.
    ''' </summary>
    Public Sub SetProxyBypassOnLocalStatus(ByVal blBypassOnLocal As Boolean)
        Dim intValue As Integer = 0

        Dim oRegKey As RegistryKey = Nothing

        Try
            oRegKey = Registry.LocalMachine.CreateSubKey(LIBRARY_REGISTRY_KEY_NAME)

            If oRegKey IsNot Nothing Then
                If blBypassOnLocal = True Then intValue = 1 Else intValue = 0

                oRegKey.SetValue("ProxyBypassOnLocal", intValue)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If oRegKey IsNot Nothing Then
                oRegKey.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Unlike the other flags, this defaults to True: a missing key, a missing value or a
    ''' non-numeric value all mean local addresses bypass the proxy.
    ''' </summary>
    Public Function IsProxyBypassOnLocal() As Boolean
        Try
            Using oRegKey = Registry.LocalMachine.OpenSubKey(LIBRARY_REGISTRY_KEY_NAME)
                If oRegKey IsNot Nothing Then
                    Dim lKeyValue As Integer = 0
                    ' The DWORD is converted to String implicitly, so 1 becomes "1" before
                    ' parsing.
                    Dim strValue As String = oRegKey.GetValue("ProxyBypassOnLocal")

                    If strValue IsNot Nothing AndAlso Integer.TryParse(strValue.ToString, lKeyValue) Then
                        Return (lKeyValue > 0)
                    End If
                End If
            End Using

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Credentials encrypt/decrypt"

    ''' <summary>
    ''' Turns stored bytes back into text. The result of the Encryption class's DecryptString is
    ''' read as ASCII, every NUL character is dropped and the text is trimmed. Decrypted bytes for
    ''' "ab" followed by two zero bytes give "ab".
    ''' </summary>
    Private Function SimpleDecrypt(ByVal lpSrcByte As Byte()) As String
        Dim intCount As Integer = 0
        Dim abytUniByte() As Byte = Nothing
        Dim achrUniChar() As Char = Nothing
        Dim strResult As String = String.Empty
        Dim oStringBuilder As StringBuilder = Nothing

        Try
            Dim cv As New Encryption
            abytUniByte = cv.DecryptString(lpSrcByte)
            achrUniChar = Encoding.ASCII.GetString(abytUniByte).ToCharArray()

            intCount = 0
            oStringBuilder = New StringBuilder()

            ' NULs are skipped anywhere in the text, not only at the end, so "a", NUL, "b" also
            ' becomes "ab".
            While intCount < achrUniChar.Length
                If achrUniChar(intCount) <> Chr(0) Then
                    oStringBuilder.Append(achrUniChar(intCount).ToString)
                End If

                intCount += 1
            End While

            strResult = oStringBuilder.ToString()

            If strResult Is Nothing Then
                Return String.Empty
            Else
                Return strResult.Trim()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Encodes the text as ASCII before handing it to EncryptString, so characters outside ASCII
    ''' are stored as '?' and come back that way from SimpleDecrypt.
    ''' </summary>
    Private Function SimpleEncrypt(ByVal lpSrcStr As String) As Byte()
        Try
            Dim cv As New Encryption
            Return cv.EncryptString(Encoding.ASCII.GetBytes(lpSrcStr))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

End Class
