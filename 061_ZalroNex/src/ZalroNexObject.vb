Imports Microsoft.Win32
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices

Public Class ZalroNexObject

    ''' <summary>
    ''' Reads the Library key and returns a WebProxy with credentials attached. Any failure,
    ''' including a missing key or value, reaches the caller after Finally has closed the key
    ''' handle.
    ''' </summary>
    Public Shared Function GetElvaRiaLibraryProxy(ByVal bypassOnLocal As Boolean) As IWebProxy
        Dim myelvariaproxy As WebProxy
        Dim elvariaWebProxy As IWebProxy
        Dim proxyDomain As String = ""
        Dim proxyServer As String = ""
        Dim proxyHost As String = ""
        Dim proxyUsername As String = ""
        Dim proxyPassword As String = ""
        Dim elvariaRegistryKey As RegistryKey = Nothing

        Try
            ' Ensure current application expected 100-continue setting
            ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
            ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

            ' This throws when proxyAddress or proxyPort is absent, and also when the key
            ' itself is missing. It runs before the key is opened here, because closing its own
            ' handle of the same key ends this one too under Mono.
            ZalroNexObject.CheckLibraryRegistryKeys()

            ' Read-only handle. CheckLibraryRegistryKeys has already thrown if this key were
            ' absent, so OpenSubKey does not return Nothing here in that case.
            elvariaRegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library")

            ' Get proxy information from registry
            proxyHost = elvariaRegistryKey.GetValue("proxyAddress", "")
            ' Removes one trailing slash, then one trailing backslash. "proxy.local/" becomes
            ' "proxy.local", and "host\/" becomes "host" after both checks, but "host/\" ends as
            ' "host/".
            If proxyHost.EndsWith("/") Then proxyHost = proxyHost.Remove(proxyHost.LastIndexOf("/"), 1)
            If proxyHost.EndsWith("\") Then proxyHost = proxyHost.Remove(proxyHost.LastIndexOf("\"), 1)

            ' Joins host and port with no validation: "proxy.local" and 8080 give
            ' "proxy.local:8080". The WebProxy constructor parses this text later.
            proxyServer = proxyHost & ":" & elvariaRegistryKey.GetValue("proxyPort", "")
            ' The plaintext values serve as fallbacks and are overwritten when the binary values
            ' below are present.
            proxyUsername = elvariaRegistryKey.GetValue("proxyUserName", "")
            proxyPassword = elvariaRegistryKey.GetValue("proxyPassword", "")

            ' ProxyUser and ProxyPass are binary values written by
            ' SetElvaRiaLibraryProxySettings. An empty array keeps the plaintext value.
            If (elvariaRegistryKey.GetValue("ProxyUser") IsNot Nothing) AndAlso (elvariaRegistryKey.GetValue("ProxyUser").length > 0) Then
                ' Trim removes padding spaces from the decoded text; SimpleDecrypt has already
                ' dropped NUL characters.
                proxyUsername = SimpleDecrypt(elvariaRegistryKey.GetValue("ProxyUser")).Trim
            End If
            If (elvariaRegistryKey.GetValue("ProxyPass") IsNot Nothing) AndAlso (elvariaRegistryKey.GetValue("ProxyPass").length > 0) Then
                proxyPassword = SimpleDecrypt(elvariaRegistryKey.GetValue("ProxyPass")).Trim
            End If

            If proxyUsername.Split("\").Length = 2 Then
                proxyDomain = proxyUsername.Split("\").GetValue(0)
                proxyUsername = proxyUsername.Split("\").GetValue(1)
            End If

            ' If auto proxy, get proxy address from pac file URL
            If CStr(elvariaRegistryKey.GetValue("useAutoProxy", "0")).Equals("1") Then
                ' The PAC file decides the address, so the manual host and port built above go
                ' unused on this path. GetAutoProxy throws when WinHTTP cannot resolve a proxy
                ' from the script.
                myelvariaproxy = GetAutoProxy(CStr(elvariaRegistryKey.GetValue("autoProxyAddress", "")), bypassOnLocal)
            Else
                ' Set Proxy
                myelvariaproxy = New WebProxy(proxyServer, bypassOnLocal)
            End If

            ' Set Credentials
            If proxyDomain Is Nothing Then
                myelvariaproxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim)
            Else
                myelvariaproxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim, proxyDomain.Trim)
            End If

            elvariaWebProxy = myelvariaproxy

        Catch ex As Exception
            Throw ex
        Finally
            If Not elvariaRegistryKey Is Nothing Then
                ' Closing in Finally releases the handle whether the build succeeds or throws.
                elvariaRegistryKey.Close()
            End If
        End Try

        Return elvariaWebProxy
    End Function

    ''' <summary>
    ''' Returns only the manual host:port text, trimmed as in GetElvaRiaLibraryProxy, whatever
    ''' the value of useAutoProxy.
    ''' </summary>
    Public Shared Function GetElvaRiaLibraryProxyAddress(ByVal bypassOnLocal As Boolean) As String
        Try
            Dim proxyServer As String = ""
            Dim proxyHost As String = ""

            ' Runs before this method opens its own handle, as in GetElvaRiaLibraryProxy. A
            ' missing key, address or port throws here with the wrapped message.
            ZalroNexObject.CheckLibraryRegistryKeys()

            Dim elvariaRegistryKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library")

            ' Get proxy information from registry
            proxyHost = elvariaRegistryKey.GetValue("proxyAddress", "")
            If proxyHost.EndsWith("/") Then proxyHost = proxyHost.Remove(proxyHost.LastIndexOf("/"), 1)
            If proxyHost.EndsWith("\") Then proxyHost = proxyHost.Remove(proxyHost.LastIndexOf("\"), 1)
            proxyServer = proxyHost & ":" & elvariaRegistryKey.GetValue("proxyPort", "")

            Return proxyServer

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Same build as GetElvaRiaLibraryProxy, but read from the 24-7 key. Failures while
    ''' reading credentials fall back to "" instead of aborting.
    ''' </summary>
    Public Shared Function Get247Proxy(ByVal bypassOnLocal As Boolean) As IWebProxy
        Dim my247Proxy As WebProxy
        Dim webProxy247 As IWebProxy
        Dim vu24seven As RegistryKey = Nothing
        Dim proxyDomain As String = String.Empty

        Try
            ' Ensure current application expected 100-continue setting
            ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
            ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

            Log("Get247Proxy started..")
            ' Throws with the 24-7 message prefix when the key, proxyAddress or proxyPort is
            ' missing, before the key is opened below.
            Check247RegistryKeys()
            Log("Check247RegistryKeys done..")

            Dim proxyServer As String
            Dim proxyHost As String
            Dim proxyUsername As String
            Dim proxyPassword As String

            vu24seven = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia 24-7")
            Log("registry key is opened.")

            ' Get proxy information from registry
            proxyHost = vu24seven.GetValue("proxyAddress", "")
            ' Same trimming as the Library reader. The backslash check runs after the log line,
            ' giving the same result as running both checks together.
            If proxyHost.EndsWith("/") Then proxyHost = proxyHost.Remove(proxyHost.LastIndexOf("/"), 1)

            If Not IsNothing(proxyHost) Then
                Log("proxyHost = " & proxyHost)
            Else
                Log("proxyHost is nothing ")
            End If
            If proxyHost.EndsWith("\") Then proxyHost = proxyHost.Remove(proxyHost.LastIndexOf("\"), 1)

            proxyServer = proxyHost & ":" & vu24seven.GetValue("proxyPort", "")
            If Not IsNothing(proxyServer) Then
                Log("proxyServer = " & proxyServer)
            Else
                Log("proxyServer is nothing ")
            End If

            Try
                ' Unlike the Library reader, a ProxyUser value that is an empty byte array is
                ' still passed to SimpleDecrypt.
                proxyUsername = vu24seven.GetValue("proxyUserName", "")
                If (vu24seven.GetValue("ProxyUser") IsNot Nothing) Then
                    Dim decryptedProxyUser As String = SimpleDecrypt(vu24seven.GetValue("ProxyUser"))
                    If Not IsNothing(decryptedProxyUser) Then
                        proxyUsername = decryptedProxyUser.Trim
                    End If
                End If
            Catch retrieveProxyDetailException As Exception
                ' The fallback also discards any plaintext proxyUserName read just before the
                ' failure, so the user name ends as "" in that case.
                proxyUsername = ""
                Log("Encountered an exception in retrieving ProxyUser value." & vbCrLf & retrieveProxyDetailException.ToString())
            End Try

            If Not IsNothing(proxyUsername) Then
                Log("ProxyUser = " & proxyUsername)
            Else
                Log("ProxyUser is nothing ")
            End If

            Try
                proxyPassword = vu24seven.GetValue("proxyPassword", "")
                If (vu24seven.GetValue("ProxyPass") IsNot Nothing) Then
                    Dim decryptedProxyPass As String = SimpleDecrypt(vu24seven.GetValue("ProxyPass"))
                    If Not IsNothing(decryptedProxyPass) Then
                        proxyPassword = decryptedProxyPass.Trim
                    End If
                End If
            Catch retrievePasswordException As Exception
                ' Same fallback as the user name, but nothing is logged, so password text never
                ' reaches Log.
                proxyPassword = ""
            End Try

            If Not IsNothing(proxyPassword) Then
                ' Only the presence of a password is logged, while the user name and domain are
                ' logged as text.
                Log("proxyPassword is set")
            Else
                Log("proxyPassword is nothing ")
            End If

            If proxyUsername.Split("\").Length = 2 Then
                proxyDomain = proxyUsername.Split("\").GetValue(0)
                proxyUsername = proxyUsername.Split("\").GetValue(1)
            End If
            If Not IsNothing(proxyDomain) Then
                Log("proxyDomain = " & proxyDomain)
            Else
                Log("proxyDomain is nothing ")
            End If
            If Not IsNothing(proxyUsername) Then
                Log("proxyUsername = " & proxyUsername)
            Else
                Log("proxyUsername is nothing ")
            End If

            ' If auto proxy, get proxy address from pac file URL
            If CStr(vu24seven.GetValue("useAutoProxy", "0")).Equals("1") Then
                ' Auto-proxy path as in the Library reader; the manual proxyServer string is
                ' ignored here.
                my247Proxy = GetAutoProxy(CStr(vu24seven.GetValue("autoProxyAddress", "")), bypassOnLocal)
                Log("currentProxy is created from GetAutoProxy")
            Else
                my247Proxy = New WebProxy(proxyServer, bypassOnLocal)
                Log("currentProxy is created from WebProxy")
            End If

            ' Set Credentials
            If proxyDomain Is Nothing Then
                my247Proxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim)
                Log("currentProxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim)")
            Else
                my247Proxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim, proxyDomain.Trim)
                Log("currentProxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim, proxyDomain.Trim)")
            End If

            Log("Return currentProxy")
            webProxy247 = my247Proxy

        Catch ex As Exception
            Throw ex
        Finally
            If Not vu24seven Is Nothing Then
                vu24seven.Close()
            End If
        End Try

        Return webProxy247
    End Function

    ''' <summary>
    ''' Returns the process default proxy as it stands, with no credentials set by this method.
    ''' </summary>
    Public Shared Function GetInternetExplorerProxy() As IWebProxy

        ' Ensure current application expected 100-continue setting
        ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
        ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

        Return WebRequest.DefaultWebProxy
    End Function

    ''' <summary>
    ''' Attaches the caller's credentials to the default proxy. proxyUsername and proxyPassword must
    ''' not be Nothing, since Split and Trim are called on them.
    ''' </summary>
    Public Shared Function GetInternetExplorerProxy(ByVal proxyUsername As String, ByVal proxyPassword As String, ByVal bypassOnLocal As Boolean) As IWebProxy
        ' Ensure current application expected 100-continue setting
        ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
        ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

        Dim myieproxy As IWebProxy = Nothing
        Dim ieWebProxy As IWebProxy
        Dim proxyDomain As String = String.Empty

        Try
            myieproxy = WebRequest.DefaultWebProxy

            If proxyUsername.Split("\").Length = 2 Then
                proxyDomain = proxyUsername.Split("\").GetValue(0)
                proxyUsername = proxyUsername.Split("\").GetValue(1)
            End If

            If proxyDomain Is Nothing Then
                myieproxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim)
            Else
                myieproxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim, proxyDomain.Trim)
            End If

            ieWebProxy = myieproxy
        Catch ex As Exception
            Throw ex
        End Try

        Return ieWebProxy
    End Function

    ''' <summary>
    ''' Assigning Nothing to a request's Proxy property makes that request connect without a proxy.
    ''' </summary>
    Public Shared Function GetEmptyProxy() As IWebProxy
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the PAC script at PacURI for DestinationUrl through WinHTTP and returns the proxy text
    ''' it yields. On failure it throws with the WinHTTP description and code.
    ''' </summary>
    Public Shared Function GetAutoProxyAddress(ByVal DestinationUrl As String, ByVal PacURI As String) As String
        ' Initialise session handle
        Dim sessionHandle As IntPtr = Win32Api.WinHttpOpen("User", Win32Api.WinHttpFlags.WINHTTP_ACCESS_TYPE_DEFAULT_PROXY, IntPtr.Zero, IntPtr.Zero, 0)

        Dim AutoProxyOptions As New Win32Api.WINHTTP_AUTOPROXY_OPTIONS
        Dim ProxyInfo As New Win32Api.WINHTTP_PROXY_INFO

        ' Fill in the structures
        AutoProxyOptions.dwFlags = Win32Api.AutodetectFlags.WINHTTP_AUTOPROXY_CONFIG_URL
        AutoProxyOptions.dwAutoDetectFlags = Win32Api.WinHttpAutoProxyFlags.WINHTTP_AUTO_DETECT_TYPE_DHCP Or Win32Api.WinHttpAutoProxyFlags.WINHTTP_AUTO_DETECT_TYPE_DNS_A
        AutoProxyOptions.lpszAutoConfigUrl = PacURI

        Try
            ' Make the call to WinHttpGetProxyForUrl with valid options.
            If Not Win32Api.WinHttpGetProxyForUrl(sessionHandle, DestinationUrl, AutoProxyOptions, ProxyInfo) Then
                ' Read straight after the failed call, before any other interop can overwrite the
                ' thread's last error.
                Dim lastError As Integer = Marshal.GetLastWin32Error
                ' A code missing from WinHttpErrors gives an empty description, and the message
                ' still ends with the numeric code.
                Throw New Exception(String.Format("Unable to get proxy url from automatic script configuration. {0} (error code: {1})", WinHttpErrors.GetErrorMessage(lastError), lastError))
            End If
        Finally
            ' Runs on both success and failure, so the handle is released even when the exception
            ' above is thrown.
            Win32Api.WinHttpCloseHandle(sessionHandle)
        End Try

        Return ProxyInfo.lpszProxy

    End Function

    ''' <summary>
    ''' Resolves the proxy once, for a fixed destination URL, and wraps it in a WebProxy. Every
    ''' request through the result uses that one address, whatever the script would choose for other
    ''' hosts.
    ''' </summary>
    Public Shared Function GetAutoProxy(ByVal autoProxyURL As String, ByVal bypassOnLocal As Boolean) As WebProxy

        ' Ensure current application expected 100-continue setting
        ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
        ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

        Dim autoProxy As New WebProxy(GetAutoProxyAddress("http://www.elvaria.com.au", autoProxyURL), bypassOnLocal)
        Return autoProxy
    End Function

    Public Shared Function GetAutoProxy(ByVal autoProxyURL As String, ByVal proxyUsername As String, ByVal proxyPassword As String, ByVal bypassOnLocal As Boolean) As IWebProxy
        Dim autoWebProxy As IWebProxy = Nothing
        Dim proxyDomain As String = String.Empty

        Try
            ' Ensure current application expected 100-continue setting
            ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
            ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

            autoWebProxy = New WebProxy(GetAutoProxyAddress("http://www.elvaria.com.au", autoProxyURL), bypassOnLocal)

            If proxyUsername.Split("\").Length = 2 Then
                proxyDomain = proxyUsername.Split("\").GetValue(0)
                proxyUsername = proxyUsername.Split("\").GetValue(1)
            End If

            If proxyDomain Is Nothing Then
                autoWebProxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim)
            Else
                autoWebProxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim, proxyDomain.Trim)
            End If

            Return autoWebProxy

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ' Overload Get Auto Proxy to be able to send custom URL
    Public Shared Function GetAutoProxy(ByVal autoProxyURL As String, ByVal bypassOnLocal As Boolean, ByVal URL As String) As IWebProxy

        ' Ensure current application expected 100-continue setting
        ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
        ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

        Dim autoProxy As New WebProxy(GetAutoProxyAddress(URL, autoProxyURL), bypassOnLocal)
        Return autoProxy
    End Function

    ''' <summary>
    ''' Combines the custom destination with credentials. Lookup or parse failures propagate
    ''' straight to the caller.
    ''' </summary>
    Public Shared Function GetAutoProxy(ByVal autoProxyURL As String, ByVal proxyUsername As String, ByVal proxyPassword As String, ByVal bypassOnLocal As Boolean, ByVal URL As String) As IWebProxy

        ' Ensure current application expected 100-continue setting
        ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
        ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

        Dim autoWebProxy As WebProxy
        Dim proxyDomain As String = String.Empty

        autoWebProxy = New WebProxy(GetAutoProxyAddress(URL, autoProxyURL), bypassOnLocal)

        If proxyUsername.Split("\").Length = 2 Then
            proxyDomain = proxyUsername.Split("\").GetValue(0)
            proxyUsername = proxyUsername.Split("\").GetValue(1)
        End If

        If proxyDomain Is Nothing Then
            autoWebProxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim)
        Else
            autoWebProxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim, proxyDomain.Trim)
        End If

        Return autoWebProxy
    End Function

    ''' <summary>
    ''' Builds a WebProxy from caller text such as "proxy.local:8080". The constructor parses it as
    ''' a URI, so malformed text throws there.
    ''' </summary>
    Public Shared Function GetCustomProxy(ByVal proxyAddress As String, ByVal proxyUsername As String, ByVal proxyPassword As String, ByVal bypassOnLocal As Boolean) As IWebProxy
        ' Ensure current application expected 100-continue setting
        ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
        ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

        Dim customProxy As WebProxy = Nothing
        Dim proxyDomain As String = String.Empty

        customProxy = New WebProxy(proxyAddress, bypassOnLocal)

        If proxyUsername.Split("\").Length = 2 Then
            proxyDomain = proxyUsername.Split("\").GetValue(0)
            proxyUsername = proxyUsername.Split("\").GetValue(1)
        End If

        If proxyDomain Is Nothing Then
            customProxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim)
        Else
            customProxy.Credentials = New NetworkCredential(proxyUsername.Trim, proxyPassword.Trim, proxyDomain.Trim)
        End If

        Return customProxy
    End Function

    ''' <summary>
    ''' No credentials are attached, so the proxy uses none unless the caller sets them.
    ''' </summary>
    Public Shared Function GetCustomProxy(ByVal proxyAddress As String, ByVal bypassOnLocal As Boolean) As IWebProxy
        ' Ensure current application expected 100-continue setting
        ' (https://docs.microsoft.com/en-us/dotnet/framework/configure-apps/file-schema/network/httpwebrequest-element-network-settings)
        ServicePointManager.Expect100Continue = ZalroNexObject.IsExpect100ContinueEnabled("0")

        Return (New WebProxy(proxyAddress, bypassOnLocal))
    End Function

    Public Shared Function IsIEAutoProxySettingEnabled() As Boolean
        ' OpenSubKey returns Nothing when Internet Settings is absent for the current user, and
        ' GetValue then throws to the caller.
        Dim AutoConfigURL As String = CStr(Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\windows\\CurrentVersion\\Internet Settings").GetValue("AutoConfigURL", ""))

        ' Any non-empty AutoConfigURL counts as enabled; the URL itself is not checked.
        If String.IsNullOrEmpty(AutoConfigURL) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function IsIEProxySettingEnabled() As Boolean
        ' ProxyEnable is normally a DWORD. CStr gives "1" or "0", CDbl turns that back into a
        ' number, and a missing value defaults to "0", giving False.
        Dim ProxyEnable As String = CStr(Registry.CurrentUser.OpenSubKey("SOFTWARE\\Microsoft\\windows\\CurrentVersion\\Internet Settings").GetValue("ProxyEnable", "0"))

        If CDbl(ProxyEnable) = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function GetCredentialsFromRegistry() As NetworkCredential
        Dim proxyDomain As String = ""
        Dim proxyUsername As String = ""
        Dim proxyPassword As String = ""

        Try
            CheckLibraryRegistryKeys()

            Dim ElvaRiaLibrary As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library")

            proxyUsername = ElvaRiaLibrary.GetValue("proxyUserName", "")
            proxyPassword = ElvaRiaLibrary.GetValue("proxyPassword", "")

            ' An empty ProxyUser array keeps the plaintext name, matching GetElvaRiaLibraryProxy.
            If (ElvaRiaLibrary.GetValue("ProxyUser") IsNot Nothing) AndAlso (ElvaRiaLibrary.GetValue("ProxyUser").length > 0) Then
                proxyUsername = SimpleDecrypt(ElvaRiaLibrary.GetValue("ProxyUser", "")).Trim
            End If
            If (ElvaRiaLibrary.GetValue("ProxyPass") IsNot Nothing) AndAlso (ElvaRiaLibrary.GetValue("ProxyPass").length > 0) Then
                proxyPassword = SimpleDecrypt(ElvaRiaLibrary.GetValue("ProxyPass", "")).Trim
            End If

            If proxyUsername.Split("\").Length = 2 Then
                proxyDomain = proxyUsername.Split("\").GetValue(0)
                proxyUsername = proxyUsername.Split("\").GetValue(1)
            End If

            If proxyDomain Is Nothing Then
                Return New System.Net.NetworkCredential(proxyUsername.Trim, proxyPassword.Trim)
            Else
                Return New System.Net.NetworkCredential(proxyUsername.Trim, proxyPassword.Trim, proxyDomain.Trim)
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Reads proxyExpect100Continue from the Library key. Any exception, including a missing key,
    ''' returns defaultValue.
    ''' </summary>
    Public Shared Function IsExpect100ContinueEnabled(ByVal defaultValue As Boolean) As Boolean
        Dim ElvaRiaLibrary As RegistryKey = Nothing
        Try
            ElvaRiaLibrary = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library")

            '=========================================================================
            '        Give a default value if it is not found in the Registry
            Dim value As Boolean
            Dim defaultValue_string As String = "0"
            If defaultValue = True Then
                defaultValue_string = "1"
            Else
                defaultValue_string = "0"
            End If

            ' CBool accepts "1" or "0", numeric DWORDs and "True" or "False". Text such as "yes"
            ' throws and falls to the Catch. A missing value converts defaultValue_string instead,
            ' so it also yields defaultValue.
            value = CBool(ElvaRiaLibrary.GetValue("proxyExpect100Continue", defaultValue_string))
            '=========================================================================
            If (Not value) Or (value.Equals(String.Empty)) Or value.Equals("0") Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return defaultValue
        Finally
            If Not ElvaRiaLibrary Is Nothing Then
                ElvaRiaLibrary.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a Basic authorization value from the Library credentials. Unlike the proxy builders,
    ''' it does not split off a domain.
    ''' </summary>
    Public Shared Function GetProxyAuthorisationHeader() As String
        Dim proxyUsername As String = ""
        Dim proxyPassword As String = ""

        Dim ElvaRiaLibrary As RegistryKey = Nothing
        Try
            CheckLibraryRegistryKeys()

            ElvaRiaLibrary = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library")

            proxyUsername = ElvaRiaLibrary.GetValue("proxyUserName", "")
            proxyPassword = ElvaRiaLibrary.GetValue("proxyPassword", "")

            ' Unlike GetCredentialsFromRegistry, any ProxyUser value, even an empty array, is
            ' decoded.
            If Not (ElvaRiaLibrary.GetValue("ProxyUser") Is Nothing) Then
                proxyUsername = SimpleDecrypt(ElvaRiaLibrary.GetValue("ProxyUser", "")).Trim
            End If
            If Not (ElvaRiaLibrary.GetValue("ProxyPass") Is Nothing) Then
                proxyPassword = SimpleDecrypt(ElvaRiaLibrary.GetValue("ProxyPass", "")).Trim
            End If

            ' An empty user name, once the encrypted values are read, means no header: "" is
            ' returned.
            If proxyUsername = "" Then Return ""

            ' Example: user "u" and password "p" give "u:p", bytes 75 3A 70, Base64 "dTpw", so the
            ' result is "Basic dTpw". ASCII encoding turns non-ASCII characters into "?".
            Return "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(proxyUsername & ":" & proxyPassword))

        Catch ex As Exception
            Throw ex
        Finally
            If Not ElvaRiaLibrary Is Nothing Then
                ElvaRiaLibrary.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reports AutoProxy only when useAutoProxy is the string "1"; a missing value defaults to "0"
    ''' and gives ManualProxy. There is no CheckLibraryRegistryKeys call, so a missing key surfaces
    ''' as the exception from GetValue.
    ''' </summary>
    Public Shared Function GetElvaRiaLibraryProxyType() As ProxyType
        Dim proxyTypeName As String = String.Empty
        Dim ElvaRiaLibrary As RegistryKey = Nothing

        Try
            ElvaRiaLibrary = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library")

            If CStr(ElvaRiaLibrary.GetValue("useAutoProxy", "0")).Equals("1") Then
                Return ProxyType.AutoProxy
            Else
                Return ProxyType.ManualProxy
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not ElvaRiaLibrary Is Nothing Then
                ElvaRiaLibrary.Close()
            End If
            ElvaRiaLibrary = Nothing
        End Try
    End Function

    Public Shared Function IsElvaRiaLibraryProxyEnabled() As Boolean
        Dim proxyEnabled As String = String.Empty
        Dim ElvaRiaLibrary As RegistryKey = Nothing

        Try
            ' Unlike the proxy builders, this does not check proxyAddress or proxyPort first, so
            ' it answers even when those values are absent.
            ElvaRiaLibrary = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library")

            ' SetElvaRiaLibraryProxySettings writes this as a DWORD, and CStr turns it into
            ' "1" for the comparison.
            If CStr(ElvaRiaLibrary.GetValue("useProxyServer", "0")).Equals("1") Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not ElvaRiaLibrary Is Nothing Then
                ElvaRiaLibrary.Close()
            End If
            ElvaRiaLibrary = Nothing
        End Try
    End Function

    Public Shared Function Is247ProxyEnabled() As Boolean
        Dim proxyEnabled As String = String.Empty
        Dim z247 As RegistryKey = Nothing

        Try
            z247 = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia 24-7")

            ' Same test as IsElvaRiaLibraryProxyEnabled, against the 24-7 key.
            If CStr(z247.GetValue("useProxyServer", "0")).Equals("1") Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not z247 Is Nothing Then
                z247.Close()
            End If
            z247 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the Library proxy on with the given address, port and encrypted credentials.
    ''' useAutoProxy and the plaintext proxyUserName and proxyPassword are left as they are. Because
    ''' the readers prefer ProxyUser and ProxyPass, the new credentials take effect.
    ''' </summary>
    Public Shared Sub SetElvaRiaLibraryProxySettings(ByVal proxyAddress As String, ByVal proxyPort As String, ByVal proxyUsername As String, ByVal proxyPassword As String, ByVal bypassOnLocal As Boolean)
        Dim subKey As String = String.Empty
        Dim ElvaRiaLibrary As RegistryKey = Nothing

        Try
            ' Opened writable. If the key does not exist, OpenSubKey returns Nothing and the first
            ' SetValue throws, which the Catch rethrows.
            ElvaRiaLibrary = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia Library", True)

            ElvaRiaLibrary.SetValue("useProxyServer", 1)
            ' Only surrounding spaces are trimmed here; the readers remove a trailing slash or
            ' backslash themselves.
            ElvaRiaLibrary.SetValue("proxyAddress", proxyAddress.Trim)
            ElvaRiaLibrary.SetValue("proxyPort", proxyPort.Trim)

            ' write encrypted username and password
            ElvaRiaLibrary.SetValue("ProxyUser", SimpleEncrypt(proxyUsername.Trim))
            ' Byte arrays are stored as binary values. Both credentials are rewritten on each
            ' call, so an empty argument stores an encrypted empty string rather than keeping the
            ' old value.
            ElvaRiaLibrary.SetValue("ProxyPass", SimpleEncrypt(proxyPassword.Trim))

        Catch ex As Exception
            Throw ex
        Finally
            If Not ElvaRiaLibrary Is Nothing Then
                ElvaRiaLibrary.Close()
            End If
            ElvaRiaLibrary = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sets only useProxyServer to 0. Address, port and stored credentials remain, and
    ''' GetElvaRiaLibraryProxy does not consult this flag.
    ''' </summary>
    Public Shared Sub DisableElvaRiaLibraryProxySettings(ByVal proxyAddress As String, ByVal proxyPort As String, ByVal proxyUsername As String, ByVal proxyPassword As String, ByVal bypassOnLocal As Boolean)
        Dim ElvaRiaLibrary As RegistryKey = Nothing

        Try
            ElvaRiaLibrary = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia Library", True)

            ElvaRiaLibrary.SetValue("useProxyServer", 0)

        Catch ex As Exception
            Throw ex
        Finally
            If Not ElvaRiaLibrary Is Nothing Then
                ElvaRiaLibrary.Close()
            End If
            ElvaRiaLibrary = Nothing
        End Try
    End Sub

    ' WARNING!!! THIS IS REVERSIBLE ENCRYPTION!!!
    Private Shared Function SimpleDecrypt(ByVal str As Byte()) As String
        ' Decrypts the registry bytes with Encryption.DecryptString and reads the result as ASCII.
        ' It then copies each character except NUL, so decrypted text "ab" followed by two NULs
        ' returns "ab".
        Dim decrypt As New Encryption
        Dim Dec_str() As Char = Encoding.ASCII.GetString(decrypt.DecryptString(str)).ToCharArray()
        Dim i As Integer = 0
        Dim decStr As String = String.Empty
        Do While (i < Dec_str.Length)
            If Not (Dec_str(i) = ControlChars.NullChar) Then
                decStr = decStr + Dec_str(i).ToString
            End If
            i = i + 1
        Loop
        Return decStr
    End Function

    ''' <summary>
    ''' Encodes the text as ASCII, so non-ASCII characters become "?" before encryption. The
    ''' returned bytes are what SimpleDecrypt reads back.
    ''' </summary>
    Private Shared Function SimpleEncrypt(ByVal str As String) As Byte()
        Dim Enc As New Encryption
        Return Enc.EncryptString(Encoding.ASCII.GetBytes(str))
    End Function

    ''' <summary>
    ''' Checks that the Library key exists and holds proxyAddress and proxyPort. Any failure,
    ''' including the exception from a missing key, is rethrown as a new Exception whose message
    ''' starts with "Cannot access ElvaRia Publisher proxy registry keys : ".
    ''' </summary>
    Private Shared Sub CheckLibraryRegistryKeys()
        Dim ElvaRiaLibrary As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library")
        Try

            If ElvaRiaLibrary.GetValue("proxyAddress") Is Nothing Then
                Throw New Exception("The proxy server address registry key is missing, please re-apply the proxy settings in ElvaRia Publisher")
            End If
            If ElvaRiaLibrary.GetValue("proxyPort") Is Nothing Then
                Throw New Exception("The proxy port registry key is missing, please re-apply the proxy settings in ElvaRia Publisher")
            End If
        Catch ex As Exception
            Throw New Exception("Cannot access ElvaRia Publisher proxy registry keys : " & ex.Message)
        Finally
            ' The handle is closed here, before callers open their own.
            If Not ElvaRiaLibrary Is Nothing Then
                ElvaRiaLibrary.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same checks on the 24-7 key, with 24-7 wording in the messages. Get247Proxy calls it before
    ''' opening the key.
    ''' </summary>
    Private Shared Sub Check247RegistryKeys()
        Dim vu24seven As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia 24-7")
        Try

            If vu24seven.GetValue("proxyAddress") Is Nothing Then
                Throw New Exception("The proxy server address registry key is missing, please re-apply the proxy settings in ElvaRia 24-7")
            End If
            If vu24seven.GetValue("proxyPort") Is Nothing Then
                Throw New Exception("The proxy port registry key is missing, please re-apply the proxy settings in ElvaRia 24-7")
            End If

        Catch ex As Exception
            Throw New Exception("Cannot access ElvaRia 24-7 proxy registry keys : " & ex.Message)
        Finally
            If Not vu24seven Is Nothing Then
                vu24seven.Close()
            End If
        End Try
    End Sub

    Private Shared Sub Log(ByVal msg As String)
    End Sub
End Class
