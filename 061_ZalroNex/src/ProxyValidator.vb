' Tests whether the test site can be reached over HTTP and reports why it cannot, choosing which
' proxy to try from UseLibraryProxy and the ZalroNexObject library proxy state. Run is the only
' entry point: it raises ProcessStarted, then calls TestConnectionWithProxy or
' TestConnectionWithoutProxy, which both call TestProxyConnection. TestProxyConnection builds the
' request through GetRequestUri from the shared DefaultTestSite and DefaultUriScheme. The status
' code travels back by ByRef through each layer. A failure becomes a WebException, which Run
' catches and reports through ProcessAborted; otherwise ProcessCompleted is raised.
Imports System.Net

Public Class ProxyValidator
    Implements IDisposable

#Region "IDisposable Implementation"
    Private disposedValue As Boolean        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Fields"
    Private Const MAX_READ_BUFFER_SIZE As Integer = 1048576 '1MB

''' <summary>
''' Shared, so changing it affects every validator; it may be a bare host, because GetRequestUri
''' adds the scheme.
''' </summary>
Private Shared _DefaultTestSite As String = "http://www.testsite.example/"
''' <summary>
''' Used only when DefaultTestSite is not already an absolute URI.
''' </summary>
Private Shared _DefaultUriScheme As String = Uri.UriSchemeHttp
#End Region

#Region "Events"
    Public Event ProcessStarted As EventHandler
    Public Event ProcessCompleted As EventHandler
    ''' <summary>
    ''' Carries the exception and the last HTTP status seen, which is 0 when no response arrived.
    ''' </summary>
    Public Event ProcessAborted As EventHandler(Of ProxyEventArgs)
#End Region

#Region "Properties"
Public Shared Property DefaultTestSite() As String
    Get
        Return _DefaultTestSite
    End Get
    Set(ByVal value As String)
        _DefaultTestSite = value
    End Set
End Property

    Public Shared Property DefaultUriScheme() As String
        Get
            Return _DefaultUriScheme
        End Get
        Set(ByVal value As String)
            _DefaultUriScheme = value
        End Set
    End Property

''' <summary>
''' Read only when UseLibraryProxy is False; the default Nothing leaves HttpWebRequest.Proxy null,
''' so the request connects directly.
''' </summary>
Public Property PredefinedProxy As IWebProxy = Nothing
Public Property UseLibraryProxy As Boolean = True
''' <summary>
''' Milliseconds, assigned to HttpWebRequest.Timeout; the default is five seconds.
''' </summary>
Public Property ConnectionTimeout As Integer = 5000
#End Region

#Region "Methods"
    ''' <summary>
    ''' Success means errorDescription is still Nothing at the end. The library and no-library paths
    ''' add an Internet Explorer proxy test only to explain a failure; they never turn it into a
    ''' success.
    ''' </summary>
    Public Sub Run()
        Dim statusCode As HttpStatusCode
        Dim proxy As IWebProxy = Nothing
        Dim errorDescription As String = Nothing

        ' Anything thrown in here is reported through ProcessAborted rather than reaching the
        ' caller, including the WebException raised below.
        Try
            OnProcessStarted(EventArgs.Empty)
            If UseLibraryProxy Then
                If ZalroNexObject.IsElvaRiaLibraryProxyEnabled Then
                    ' GetCurrentProxy reads a fresh ZalroNexObjectEx; if that reports no library
                    ' proxy, it returns GetEmptyProxy rather than Nothing.
                    proxy = GetCurrentProxy()
                    Dim result As String = TestConnectionWithProxy(proxy, statusCode)
                    ' Keeps the library proxy's status so it can be reported if the Internet
                    ' Explorer test fails only on authentication.
                    Dim lastStatusCode = statusCode
                    If Not result.Equals("Success") Then
                        ' A 407 from the library proxy means the credentials are at fault, so the
                        ' Internet Explorer proxy is not tried.
                        If statusCode = HttpStatusCode.ProxyAuthenticationRequired Then
                            errorDescription = "The application cannot connect to the Internet using the supplied proxy server credentials."
                        Else
                            proxy = ZalroNexObject.GetInternetExplorerProxy()
                            Dim ieResult As String = TestConnectionWithProxy(proxy, statusCode)
                            If statusCode = HttpStatusCode.ProxyAuthenticationRequired Then
                                ' The 407 here belongs to the Internet Explorer test, so the
                                ' status from the first attempt is restored for ProcessAborted.
                                statusCode = lastStatusCode
                                errorDescription = "The application cannot connect to the Internet using the supplied proxy settings. However, your current Internet Explorer proxy settings seems to be working provided valid proxy server credentials are supplied."
                            Else
                                If ieResult.Equals("Success") Then
                                    errorDescription = "The application cannot connect to the Internet using the supplied proxy settings. However, your current Internet Explorer proxy settings allow you to connect to the Internet successfully."
                                Else
                                    errorDescription = "The application cannot connect to the Internet using either the supplied proxy settings or the default Internet Explorer proxy settings. Please make sure the Internet connection is available and the proxy settings are valid."
                                End If
                            End If
                        End If
                    End If
                Else
                    ' With no library proxy, a direct connection is tried first; the Internet
                    ' Explorer proxy is tested only when that fails.
                    Dim result As String = TestConnectionWithoutProxy(statusCode)
                    Dim lastStatusCode = statusCode
                    If Not result.Equals("Success") Then
                        proxy = ZalroNexObject.GetInternetExplorerProxy()
                        Dim ieResult As String = TestConnectionWithProxy(proxy, statusCode)
                        ' If the Internet Explorer proxy works where the direct connection failed,
                        ' the network probably needs a proxy.
                        If ieResult.Equals("Success") Then
                            errorDescription = "The application may require a proxy server to connect to the Internet. However, valid proxy settings are not set up within the application. You may refer to the current Internet Explorer proxy settings for details of your proxy server."
                        Else
                            If statusCode = HttpStatusCode.ProxyAuthenticationRequired Then
                                statusCode = lastStatusCode
                                errorDescription = "The application may require a proxy server to connect to the Internet. However, your current Internet Explorer proxy settings seems to be working provided valid proxy server credentials are supplied."
                            Else
                                errorDescription = "The application cannot connect to the Internet and no proxy settings are set up within the application. Moreover, the application cannot connect to the Internet with the current Internet Explorer proxy settings. Please make sure the Internet connection is available and/or the proxy settings are set up correctly if required."
                            End If
                        End If
                    End If
                End If
            Else
                ' An explicit proxy gets no fallback; the raw failure text becomes the error.
                proxy = PredefinedProxy
                Dim result As String = TestConnectionWithProxy(proxy, statusCode)
                If Not result.Equals("Success") Then
                    errorDescription = result
                End If
            End If

            If Not String.IsNullOrEmpty(errorDescription) Then
                Throw New WebException(errorDescription)
            End If

            OnProcessCompleted(EventArgs.Empty)
        Catch ex As Exception
            ' statusCode holds whatever the most recent test stored, so after a fallback it may
            ' describe the second attempt.
            OnProcessAborted(New ProxyEventArgs() With {.Exception = ex, .ConnectionStatus = statusCode})
        End Try
    End Sub

    Protected Overridable Sub OnProcessStarted(e As EventArgs)
        RaiseEvent ProcessStarted(Me, e)
    End Sub

    Protected Overridable Sub OnProcessCompleted(e As EventArgs)
        RaiseEvent ProcessCompleted(Me, e)
    End Sub

    Protected Overridable Sub OnProcessAborted(e As ProxyEventArgs)
        RaiseEvent ProcessAborted(Me, e)
    End Sub

    ''' <summary>
    ''' When both the auto-configured and manual library proxies are flagged, the auto-configured
    ''' one wins because it is checked first.
    ''' </summary>
    Private Function GetCurrentProxy() As IWebProxy
        Dim foundProxy As IWebProxy = Nothing
        Dim elvariaProxy As ZalroNexObjectEx = Nothing

        elvariaProxy = New ZalroNexObjectEx

        ' Check if library proxy server is used
        If elvariaProxy.IsLibraryProxyEnabled Then
            If elvariaProxy.IsAutoConfiguratedProxyEnabled Then ' Indicate auto proxy is used
                foundProxy = elvariaProxy.GetAutoConfiguratedProxy
            Else ' Indicate manual proxy is used
                foundProxy = elvariaProxy.GetLibraryProxy
            End If
        Else ' When the library proxy server is not enabled
            foundProxy = elvariaProxy.GetEmptyProxy
        End If

        Return foundProxy
    End Function

    Private Function GetRequestUri(address As String) As Uri
        Dim requestUri As Uri = Nothing
        ' Check if the given address is absolute
        If Not Uri.TryCreate(address, UriKind.Absolute, requestUri) Then
            ' Add the scheme prefix to the address in case the address is relative
            address = String.Format("{0}://{1}", DefaultUriScheme, address)
            requestUri = New Uri(address)
        End If
        Return requestUri
    End Function

    ''' <summary>
    ''' Returns Nothing when a response arrives without an exception, otherwise an error message.
    ''' statusCode stays 0 when no HTTP response was received at all.
    ''' </summary>
    Private Function TestProxyConnection(proxy As IWebProxy, ByRef statusCode As HttpStatusCode) As String
        Dim request As HttpWebRequest = Nothing
        Dim errorDescription As String = Nothing

        ' Reset so callers can treat 0 as "no response" rather than a leftover value.
        statusCode = 0
        Try
            ' The WebRequest is narrowed to HttpWebRequest; a scheme that yields another request
            ' type fails the conversion and lands in the outer Catch.
            request = WebRequest.Create(GetRequestUri(DefaultTestSite))
            request.Timeout = ConnectionTimeout
            request.Proxy = proxy
            request.KeepAlive = False  'NOTE: without this, the proxy authentication may not work

            Try
                ' HttpWebRequest throws WebException for error statuses, so this line normally
                ' records a successful code.
                Using response As HttpWebResponse = request.GetResponse()
                    statusCode = response.StatusCode
                End Using
            Catch ex As WebException
                'NOTE: remote server may trigger proxy authentication exception if the proxy server credentials supplied are incorrect
                If ex.Response IsNot Nothing Then
                    Using errorResponse As WebResponse = ex.Response
                        statusCode = CType(errorResponse, HttpWebResponse).StatusCode
                    End Using
                End If
                ' The inner exception, such as a socket failure, usually explains the cause more
                ' precisely than the outer message.
                If ex.InnerException IsNot Nothing Then
                    errorDescription = ex.InnerException.Message
                Else
                    errorDescription = ex.Message
                End If
            Catch ex As Exception
                errorDescription = ex.Message
            End Try
        Catch ex As Exception
            errorDescription = ex.Message
        End Try

        Return errorDescription
    End Function

    ''' <summary>
    ''' Maps the status to a message. 0 returns the raw error, 502 means the service is unavailable
    ''' and 407 means authentication is required. Any other code outside 200–299 gets a generic
    ''' text, for example 404 gives "...status code is NotFound.", because the enum's ToString
    ''' yields its name. A 2xx code leaves "Success".
    ''' </summary>
    Private Function TestConnectionWithProxy(proxy As IWebProxy, ByRef statusCode As HttpStatusCode) As String
        Dim result As String = "Success"

        Try
            Dim errorDescription As String = TestProxyConnection(proxy, statusCode)
            If statusCode = 0 Then ' No status code is returned, the test may not be connected
                result = errorDescription
            ElseIf statusCode = HttpStatusCode.BadGateway Then
                result = String.Format("Fail to connect to {0}. Remote web service may not be available.", DefaultTestSite)
            ElseIf statusCode = HttpStatusCode.ProxyAuthenticationRequired Then
                result = String.Format("Fail to connect to {0}. Proxy authentication is required.", DefaultTestSite)
            ElseIf statusCode < 200 OrElse statusCode >= 300 Then
                result = String.Format("Fail to connect to {0}. The returned HTTP Status code is {1}.", DefaultTestSite, statusCode.ToString)
            End If
        Catch ex As Exception
            result = ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Passes Nothing as the proxy, so the request connects directly. It has no 407 branch, so a
    ''' 407 here falls into the generic status message.
    ''' </summary>
    Private Function TestConnectionWithoutProxy(ByRef statusCode As HttpStatusCode) As String
        Dim result As String = "Success"

        Try
            Dim errorDescription As String = TestProxyConnection(Nothing, statusCode)
            If statusCode = 0 Then ' No status code is returned, the test may not be connected
                result = errorDescription
            ElseIf statusCode = HttpStatusCode.BadGateway Then
                result = String.Format("Fail to connect to {0}. Remote web service may not be available.", DefaultTestSite)
            ElseIf statusCode < 200 OrElse statusCode >= 300 Then
                result = String.Format("Fail to connect to {0}. The returned HTTP Status code is {1}.", DefaultTestSite, statusCode.ToString)
            End If
        Catch ex As Exception
            result = ex.Message
        End Try

        Return result
    End Function
#End Region

End Class
