' Windows form that checks outbound HTTP connectivity by requesting a chosen URL in several ways
' and appending each outcome to resultTextBox. The full test builds its target from the licence
' values read from HKLM or from the destination text box. It then tries the configured library
' proxy (auto or manual), the Internet Explorer proxy and no proxy in turn, advancing
' testProgressBar after each stage. A third radio choice instead runs testPost against three
' exchange hosts. The quick test makes one GET through the library proxy, and it and testPost
' disable the test buttons while they run.
Imports Microsoft.Win32
Imports System.Net

Public Class ProxyTest

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Runs the full diagnostic. testUrl must be chosen by the radio buttons before any request is
    ''' built, and the report is cleared first so each run starts fresh. Every request stage wraps
    ''' its own Try, so a failure is written to the report and the next stage still runs.
    ''' </summary>
    Private Sub testProxyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles testProxyButton.Click

        Dim licenceUrl As String
        Dim rName As String
        Dim rKey As String
        Dim rUrl As String
        Dim testUrl As String
        Dim webResult As String
        testUrl = ""
        webResult = ""


        rName = ""
        rKey = ""
        ' The maximum of 3 matches the three increments on each path: after the library-proxy
        ' stage, after the IE stage and at the end, or once per host in the POST branch.
        testProgressBar.Value = 0
        testProgressBar.Maximum = 3

        resultTextBox.Clear()

        'Setup the test url
        If licenceRadioBtn.Checked = True Then
            ' Either getter can show a message box and return Nothing; String.Format then inserts
            ' an empty string, so the test still runs with blank query values.
            rKey = GetLicenseKey()
            rName = GetLicenseName()
            rUrl = String.Format("http://www.videolibrary.example/videolicence/validatevideolicence.php?ln={0}&lk={1}", rName, rKey)
            testUrl = rUrl
            resultTextBox.Text += "Licence Renewal Test" & Environment.NewLine
            resultTextBox.Text += "License Name : " & rName & Environment.NewLine & Environment.NewLine
        ElseIf destinationURLRadioBtn.Checked Then
            ' The text is used as typed; an empty or malformed value makes WebRequest.Create throw
            ' inside each stage's Try, and the message is reported rather than ending the run.
            testUrl = destinationURLTextBox.Text
        Else
            ' POST branch: the three hosts are probed in sequence, with Application.DoEvents after
            ' each so the form repaints between blocking calls; Exit Sub skips all the GET stages
            ' below.
            resultTextBox.Text = ""
            testPost("http://exchange-au.videolibrary.example")
            testProgressBar.Increment(1)
            Application.DoEvents()
            testPost("http://exchange-uk.videolibrary.example")
            testProgressBar.Increment(1)
            Application.DoEvents()
            testPost("http://exchange-nz.videolibrary.example")
            testProgressBar.Increment(1)
            Application.DoEvents()
            Exit Sub
        End If

        resultTextBox.Text += "Testing ElvaRia Publisher Settings" & Environment.NewLine

        ' Stage 1 runs only when the library proxy is enabled; otherwise one notice is written and
        ' control moves on to the IE stage.
        If ZalroNexObject.IsElvaRiaLibraryProxyEnabled = True Then
            If ZalroNexObject.GetElvaRiaLibraryProxyType = ProxyType.AutoProxy Then
                resultTextBox.Text += "Auto Proxy setting detected" & Environment.NewLine

                'Auto proxy configured
                Dim uri As String
                Dim cvKey As RegistryKey = Nothing
                Try
                    ' If the key is absent OpenSubKey returns Nothing and GetValue throws into the
                    ' Catch below; an absent value defaults to an empty string.
                    cvKey = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia Library")
                    autoProxyAddressTextBox.Text = cvKey.GetValue("autoProxyAddress", "")

                    ' The script lookup uses the destination text box text rather than testUrl.
                    uri = ZalroNexObject.GetAutoProxyAddress(destinationURLTextBox.Text, autoProxyAddressTextBox.Text)

                    If uri Is Nothing Then

                        resultTextBox.Text += "Auto proxy script did not return a proxy  (" & autoProxyAddressTextBox.Text & ") :" & Environment.NewLine

                    Else
                        resultTextBox.Text += "Using proxy : " & ZalroNexObject.GetAutoProxy(autoProxyAddressTextBox.Text, True).Address.ToString & " to connect to : " & destinationURLTextBox.Text & Environment.NewLine
                    End If


                Catch ex As Exception
                    resultTextBox.Text += "Auto Proxy test failed :" & ex.Message & Environment.NewLine
                Finally
                    ' Closed in Finally so the registry handle is released whether or not the
                    ' script lookup threw.
                    If Not cvKey Is Nothing Then cvKey.Close()
                End Try

            Else


                Dim wrProxy As System.Net.WebRequest = Nothing
                Dim wresProxy As System.Net.WebResponse = Nothing
                resultTextBox.Text += "Manual Proxy setting detected" & Environment.NewLine
                Try
                    ' Manual proxy: a plain request to the proxy's own address checks that the
                    ' server answers; no Proxy is set on this request, and the target URL is tried
                    ' separately below.
                    wrProxy = System.Net.WebRequest.Create(ZalroNexObject.GetElvaRiaLibraryProxyAddress(True))
                    wresProxy = wrProxy.GetResponse

                    resultTextBox.Text += "Successfully contacted proxy server : " & ZalroNexObject.GetElvaRiaLibraryProxyAddress(True) & Environment.NewLine
                    resultTextBox.Text += "Using proxy server to connect to target URL" & Environment.NewLine
                Catch ex As Exception
                    ' A WebException is reported only when its message equals the 407 text
                    ' exactly, so the check depends on the runtime's message wording; other
                    ' WebExceptions from this probe add no line.
                    If TypeOf ex Is System.Net.WebException Then
                        If ex.Message = "The remote server returned an error: (407) Proxy Authentication Required." Then
                            resultTextBox.Text += "Proxy Server contacted, but authentication failed : " & ZalroNexObject.GetElvaRiaLibraryProxyAddress(True) & Environment.NewLine
                        End If
                    Else
                        resultTextBox.Text += "Could not contact Proxy Server : " & ZalroNexObject.GetElvaRiaLibraryProxyAddress(True) & Environment.NewLine
                        resultTextBox.Text += ex.Message
                    End If


                End Try


                ' The response is closed before the request is aborted, each in its own Try so one
                ' failing release does not skip the other; such errors go only to the console.
                Try
                    If Not wresProxy Is Nothing Then wresProxy.Close()
                Catch ex As Exception
                    Console.WriteLine(ex.ToString())
                End Try

                Try
                    If Not wrProxy Is Nothing Then wrProxy.Abort()
                Catch ex As Exception
                    Console.WriteLine(ex.ToString())
                End Try

            End If


            ' Stage 1 target test: a GET to testUrl through the library proxy with registry
            ' credentials and a Proxy-Authorization header, run after either probe whatever its
            ' outcome.
            Dim testReq As System.Net.HttpWebRequest = Nothing
            Dim testRes As System.Net.WebResponse = Nothing
            Try

                resultTextBox.Text += "Using proxy server to connect to target URL" & Environment.NewLine
                ' Assigning the WebRequest to an HttpWebRequest variable compiles only as an
                ' implicit narrowing conversion; a non-HTTP scheme such as file makes it throw
                ' InvalidCastException, which the general Catch reports.
                testReq = WebRequest.Create(testUrl)
                testReq.Method = "GET"
                testReq.Proxy = ZalroNexObject.GetElvaRiaLibraryProxy(True)
                testReq.Credentials = ZalroNexObject.GetCredentialsFromRegistry
                testReq.Headers("Proxy-Authorization") = ZalroNexObject.GetProxyAuthorisationHeader

                ' GetResponse throws WebException for connection failures and for error statuses
                ' such as 404 or 407, so only a successful status reaches the Content-type line.
                testRes = testReq.GetResponse
                resultTextBox.Text += "Target URL was successfully contacted, returned Content-type: " & testRes.ContentType & Environment.NewLine

            Catch wex As System.Net.WebException
                If wex.Message.Equals("The underlying connection was closed: Unable to connect to the remote server.") Then
                    'proxy server specified did not respond
                    resultTextBox.Text += "Could not contact Proxy Server : " & wex.Message & Environment.NewLine
                Else
                    resultTextBox.Text += "Could not contact Proxy Server : " & wex.Message & Environment.NewLine
                End If
            Catch ex As Exception
                resultTextBox.Text += ex.Message & Environment.NewLine
            End Try

            Try
                If Not testRes Is Nothing Then testRes.Close()
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try

            Try ' Free the resources of the HttpWebRequest object by calling its Abort method. 
                If Not testReq Is Nothing Then testReq.Abort()
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try

        Else
            resultTextBox.Text += "ElvaRia Publisher proxy settings are currently not enabled" & Environment.NewLine
        End If
        resultTextBox.Text += Environment.NewLine
        ' First progress step, reached whether stage 1 ran, failed or was skipped.
        testProgressBar.Increment(1)

        'test using Internet Exploer settings 
        Try
            ' Stage 2 repeats the GET with the Internet Explorer proxy, no credentials and a 20
            ' second timeout (20000 ms); the outer Try keeps a failure in this or the next stage
            ' inside the handler.
            Dim ieRequest As System.Net.WebRequest = Nothing
            Dim ieResp As System.Net.WebResponse = Nothing
            Try
                ieRequest = WebRequest.Create(testUrl)
                ieRequest.Proxy = ZalroNexObject.GetInternetExplorerProxy()
                ieRequest.Timeout = 20000
                resultTextBox.Text += "Testing Internet Explorer settings" & Environment.NewLine
                ieResp = ieRequest.GetResponse
                resultTextBox.Text += "Target URL was successfully contacted, returned Content-type: " & ieResp.ContentType & Environment.NewLine
            Catch ex As Exception
                resultTextBox.Text += ex.Message & Environment.NewLine
            End Try

            Try
                If Not ieResp Is Nothing Then ieResp.Close()
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try

            Try ' Free the resources of the HttpWebRequest object by calling its Abort method. 
                If Not ieRequest Is Nothing Then ieRequest.Abort()
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try
            resultTextBox.Text += Environment.NewLine
            testProgressBar.Increment(1)

            ' test using no proxy

            Dim eplRequest As System.Net.HttpWebRequest = Nothing
            Dim eplResp As System.Net.WebResponse = Nothing
            Try
                eplRequest = WebRequest.Create(testUrl)
                ' Stage 3 sets no timeout, so the request waits for the WebRequest default of 100
                ' seconds.
                eplRequest.Proxy = ZalroNexObject.GetEmptyProxy()

                resultTextBox.Text += "Testing no proxy" & Environment.NewLine
                eplResp = eplRequest.GetResponse
                resultTextBox.Text += "Target URL was successfully contacted, returned Content-type: " & eplResp.ContentType & Environment.NewLine
            Catch ex As Exception
                resultTextBox.Text += ex.Message & Environment.NewLine
            End Try

            Try
                If Not eplResp Is Nothing Then eplResp.Close()
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try

            Try ' Free the resources of the HttpWebRequest object by calling its Abort method. 
                If Not eplRequest Is Nothing Then eplRequest.Abort()
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try

        ' Final step; with the earlier two it brings the bar to its maximum of 3.
        testProgressBar.Increment(1)
    End Sub

    ''' <summary>
    ''' Reads the License Key value from the application's HKLM key. A missing key makes OpenSubKey
    ''' return Nothing, the GetValue call then throws and the inner Catch sets an empty string, so a
    ''' missing key and a missing value both end in the same message box and a Nothing result. The
    ''' Finally closes the key on every path, including the early Returns.
    ''' </summary>
    Public Function GetLicenseKey() As String
        Dim keyLetter As String
        keyLetter = String.Empty
        Dim cvKey As RegistryKey
        cvKey = Nothing
        Try
            Try
                cvKey = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia Library")
            Catch ex As Exception
                MsgBox("ElvaRia Publisher was unable to find the ElvaRia configuration information within the Windows system registry.", MsgBoxStyle.Critical, "ElvaRia")
                Return Nothing
            End Try
            ' retrieve the license key from registry
            Try
                keyLetter = cvKey.GetValue("License Key")
            Catch ex0 As Exception
                keyLetter = ""
            End Try
            ' VB string comparison treats Nothing as equal to "", so an absent value (GetValue
            ' returns Nothing) takes the same branch as an empty one.
            If keyLetter = "" Then
                MsgBox("The installer was unable locate your ElvaRia Publisher licence key." & vbCrLf & vbCrLf & "Please ensure that a valid licence key has been entered into ElvaRia Publisher.", MsgBoxStyle.Critical, "ElvaRia")
                Return Nothing
            Else
                Return keyLetter
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not cvKey Is Nothing Then
                cvKey.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Same pattern as GetLicenseKey for the School Name value: a missing key or an empty value
    ''' shows a message box and returns Nothing, and the key is closed in Finally.
    ''' </summary>
    Public Function GetLicenseName() As String
        Dim schoolName As String
        schoolName = String.Empty
        Dim cvKey As RegistryKey
        cvKey = Nothing
        Try
            Try
                cvKey = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia Library")
            Catch ex As Exception
                MsgBox("ElvaRia Publisher was unable to find the ElvaRia configuration information within the Windows system registry.", MsgBoxStyle.Critical, "ElvaRia Publisher")
                Return Nothing
            End Try
            ' retrieve the school name from registry
            Try
                schoolName = cvKey.GetValue("School Name")
            Catch ex0 As Exception
                schoolName = String.Empty
            End Try
            If schoolName = "" Then
                MsgBox("The installer was unable locate your ElvaRia licence name." & vbCrLf & vbCrLf & "Please ensure that a valid ElvaRia licence key has been entered into ElvaRia Publisher.", MsgBoxStyle.Critical, "ElvaRia Publisher")
                Return Nothing
            Else
                Return schoolName
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not cvKey Is Nothing Then
                cvKey.Close()
            End If
        End Try
    End Function

    Private Sub licenceRadioBtn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles licenceRadioBtn.CheckedChanged

    End Sub

    Private Sub ProxyTest_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub


    ''' <summary>
    ''' Single GET through the library proxy. Both test buttons are disabled for the duration so a
    ''' second click cannot start an overlapping run.
    ''' </summary>
    Private Sub quickTestButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles quickTestButton.Click

        quickTestButton.Enabled = False
        testProxyButton.Enabled = False

        Dim rUrl, testUrl As String

        ' Both getters run before the radio check, so their message boxes can appear even when the
        ' destination URL option is selected; a Nothing from either concatenates as an empty
        ' string.
        rUrl = "http://www.videolibrary.example/videolicence/validatevideolicence.php?ln=" & GetLicenseName() & "&lk=" & GetLicenseKey()

        If licenceRadioBtn.Checked = True Then
            testUrl = rUrl
            resultTextBox.Text += "Licence Renewal Test" & Environment.NewLine
            resultTextBox.Text += "License Name : " & GetLicenseName() & Environment.NewLine & Environment.NewLine
        Else
            testUrl = destinationURLTextBox.Text
        End If


        Dim request As System.Net.HttpWebRequest = Nothing
        Dim response As System.Net.WebResponse = Nothing
        Try
            ' Plain assignment replaces the report, including the licence lines written just
            ' above, so the box starts from this line.
            resultTextBox.Text = "Using proxy server to connect to " & testUrl & Environment.NewLine

            request = WebRequest.Create(testUrl)
            request.Method = "GET"
            ' 30 second timeout (30000 ms), longer than the 20 seconds used for the IE stage of
            ' the full test.
            request.Timeout = 30000
            request.Proxy = ZalroNexObject.GetElvaRiaLibraryProxy(True)
            request.Credentials = ZalroNexObject.GetCredentialsFromRegistry
            request.Headers("Proxy-Authorization") = ZalroNexObject.GetProxyAuthorisationHeader

            response = request.GetResponse

            resultTextBox.Text += "Target URL was successfully contacted, returned Content-type: " & response.ContentType & Environment.NewLine
        Catch wex As System.Net.WebException
            If wex.Message.Equals("The underlying connection was closed: Unable to connect to the remote server.") Then
                'proxy server specified did not respond
                resultTextBox.Text += "Could not contact Proxy Server : " & wex.Message & Environment.NewLine
            Else
                resultTextBox.Text += "Could not contact Proxy Server : " & wex.Message & Environment.NewLine
            End If
        Catch ex As Exception
            resultTextBox.Text += ex.Message & Environment.NewLine
        End Try

        Try
            If Not response Is Nothing Then response.Close()
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try

        Try ' Free the resources of the HttpWebRequest object by calling its Abort method. 
            If Not request Is Nothing Then request.Abort()
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try


        ' Reached after the Catches and the release steps, which absorb request errors, so the
        ' buttons come back after a failed test too.
        quickTestButton.Enabled = True
        testProxyButton.Enabled = True

    End Sub


#Region "POst Test"

    ''' <summary>
    ''' POSTs the four ASCII bytes of "TEST" to targetURL through the library proxy with a 10 second
    ''' timeout and expects the body to be exactly "OK". All three buttons are disabled for the call
    ''' so a second test cannot start in the middle.
    ''' </summary>
    Private Sub testPost(Optional ByVal targetURL As String = "http://exchange-au.videolibrary.example")
        quickTestButton.Enabled = False
        testProxyButton.Enabled = False
        Button3.Enabled = False

        Dim request As System.Net.WebRequest = Nothing
        Dim response As System.Net.WebResponse = Nothing

        Dim postData() As Byte, result() As Byte
        Try
            resultTextBox.Text += "Using proxy server to connect to " & targetURL & Environment.NewLine

            request = WebRequest.Create(targetURL)
            request.Method = "POST"
            request.Timeout = 10000
            request.Proxy = ZalroNexObject.GetElvaRiaLibraryProxy(True)
            request.Credentials = ZalroNexObject.GetCredentialsFromRegistry
            request.Headers("Proxy-Authorization") = ZalroNexObject.GetProxyAuthorisationHeader

            ' ASCII encoding of "TEST" yields 4 bytes, one per character.
            postData = System.Text.Encoding.ASCII.GetBytes("TEST")
            ' VB array bounds are inclusive, so New Byte(1000) holds 1001 bytes.
            result = New Byte(1000) {}

            ' Set before the request stream is opened; it must equal the bytes written, here 4.
            request.ContentLength = postData.Length


            request.GetRequestStream.Write(postData, 0, postData.Length)
            request.GetRequestStream.Flush()
            request.GetRequestStream.Close()
            response = request.GetResponse


            ' Decoding uses the response's Content-Length as the byte count: a reply of "OK" with
            ' length 2 gives exactly "OK". A missing length (-1) or one above 1001 makes GetString
            ' throw, and the general Catch reports the message.
            response.GetResponseStream.Read(result, 0, result.Length)
            Dim responseString As String = System.Text.Encoding.ASCII.GetString(result, 0, CInt(response.ContentLength))

            ' Any other body, for example "OK" followed by a newline with length 3, is shown as
            ' unexpected along with the text received.
            If responseString = "OK" Then
                resultTextBox.Text += "Target URL was successfully contacted, returned Content-type: " & response.ContentType & Environment.NewLine
            Else
                resultTextBox.Text += "Target URL was contacted but returned something not expected: " & responseString & Environment.NewLine
            End If

            response.Close()

        Catch wex As System.Net.WebException
            ' As in the GET stages, both branches write the WebException message; the
            ' connection-closed text is matched by exact wording.
            If wex.Message.Equals("The underlying connection was closed: Unable to connect to the remote server.") Then
                'proxy server specified did not respond
                resultTextBox.Text += "Could not contact Proxy Server : " & wex.Message & Environment.NewLine
            Else
                resultTextBox.Text += "Could not contact Proxy Server : " & wex.Message & Environment.NewLine
            End If
        Catch ex As Exception
            resultTextBox.Text += ex.Message & Environment.NewLine
        End Try

        Try
            If Not response Is Nothing Then response.Close()
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try

        Try ' Free the resources of the HttpWebRequest object by calling its Abort method. 
            ' Aborting after the close releases the request even if GetResponse threw before a
            ' response existed.
            If Not request Is Nothing Then request.Abort()
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try

        testProxyButton.Enabled = True
        quickTestButton.Enabled = True
        Button3.Enabled = True
        ' Blank line separating this host's result from the next host when the three are run in
        ' sequence.
        resultTextBox.Text += vbCrLf
    End Sub



#End Region

End Class
