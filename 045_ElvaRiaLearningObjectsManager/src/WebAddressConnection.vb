' Downloads one web address to a file over HTTP, either on the calling thread or on a worker
' thread, while keeping state that callers can poll. A caller first runs getWebRequest to open the
' response and learn ContentLength; a negative value marks a failure, with LastError set for most
' codes. The caller then runs writeToStream, which copies the response body into a .part file and
' then onto the target name. IsConnecting, IsDownloading and Progress report each phase. Byte
' counts also go to the WebAddressDetails given to the constructor, whose totals can be shared by
' several connections to give TotalProgress.
Imports System.Net

Public Class WebAddressConnection
    Inherits WebAddressDetails

    Private address As String
    Private usrName As String
    Private psword As String

    Private blConnecting As Boolean
    Private blDownloading As Boolean
    Private timeOut As Integer
    Private thLoad As Threading.Thread

    Private startTime As Date

    Private fileName As String
    Private contLength As Long

    Private webReq As WebRequest
    Private resp As WebResponse
    Private bytesRead As Long
    Private dlStream As IO.Stream

    ''' <summary>
    ''' Set only by the second constructor. BytesToRead, AddBytesRead, TotalProgress and
    ''' writeToStream all go through it, so that constructor is needed before any of them is used.
    ''' </summary>
    Private webAddrDetails As WebAddressDetails

    Private lsterror As String

    ''' <summary>
    ''' Create a new instance of the WebAddressConnection
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Create a new instance of the WebAddressConnection
    ''' </summary>
    Public Sub New(ByVal webAddr As WebAddressDetails)
        ' The base part takes the address from webAddr, and webAddr itself is kept so byte totals
        ' accumulate in it.
        MyBase.New(webAddr.WebAddress)
        Me.webAddrDetails = webAddr
    End Sub

#Region "Properties"
    ''' <summary>
    ''' the length of the file
    ''' </summary>
    Public ReadOnly Property ContentLength() As Long
        Get
            Return contLength
        End Get
    End Property

    ''' <summary>
    ''' Number of bytes currently received
    ''' </summary>
    Public ReadOnly Property ReceivedBytes() As Long
        Get
            Return bytesRead
        End Get
    End Property


    Public ReadOnly Property LastError As String
        Get
            Return Me.lsterror
        End Get
    End Property

#End Region

    Public Function IsConnecting() As Boolean
        Return blConnecting
    End Function

    Public Function IsDownloading() As Boolean
        Return blDownloading
    End Function

    ''' <summary>
    ''' While connecting, progress is elapsed time against the timeout: 15 s into a 30 s timeout
    ''' gives 50. While downloading, it is bytes against ContentLength: 512 of 2048 gives 25. With
    ''' neither flag set the result is 0, and anything above 100 is clamped.
    ''' </summary>
    Public Function Progress() As Integer
        Dim intProgress As Integer
        If blConnecting Then
            intProgress = CInt((Date.Now.Subtract(startTime).TotalSeconds / timeOut) * 100)
        ElseIf blDownloading Then
            intProgress = CInt((bytesRead / contLength) * 100)
        End If
        If intProgress > 100 Then
            Return 100
        Else
            Return intProgress
        End If
    End Function
    ''' <summary>
    ''' Forwards to the shared details object, so every connection built on the same
    ''' WebAddressDetails adds to one target and one total.
    ''' </summary>
    Public Overrides Property BytesToRead() As Long
        Set(ByVal value As Long)
            Me.webAddrDetails.BytesToRead = value
        End Set
        Get
            Return webAddrDetails.BytesToRead
        End Get
    End Property
    ''' <summary>
    ''' Used as an accumulator: writeToStream adds each chunk with += and takes the whole download
    ''' back out on failure.
    ''' </summary>
    Public Overrides Property AddBytesRead() As Long
        Set(ByVal value As Long)
            Me.webAddrDetails.AddBytesRead = value
        End Set
        Get
            Return webAddrDetails.AddBytesRead
        End Get
    End Property
    Public Overrides Function TotalProgress() As Long
        Return Me.webAddrDetails.TotalProgress()
    End Function

    ''' <summary>
    ''' Gets the Web Request and Web Response objects.
    ''' </summary>
    Public Function getWebRequest(ByVal webAddress As String, Optional ByVal username As String = Nothing, Optional ByVal password As String = Nothing, Optional ByVal timeOut As Integer = 30, Optional ByVal blThreaded As Boolean = False) As Long
        Me.address = webAddress
        If username IsNot Nothing Then
            Me.UserName = username
        End If
        If password IsNot Nothing Then
            Me.Password = password
        End If
        Me.timeOut = timeOut

        ' startTime anchors the time-based branch of Progress.
        startTime = Date.Now()
        ' Abort stops any earlier worker first, so an instance runs one background operation at a
        ' time. The caller then polls IsConnecting and reads ContentLength once it turns False.
        If blThreaded Then
            Abort()
            Me.blConnecting = True
            thLoad = New Threading.Thread(New Threading.ThreadStart(AddressOf getWebRequest))
            thLoad.Start()
        Else
            Me.blConnecting = True
            Me.getWebRequest()
            Return Me.ContentLength
        End If
        ' The threaded path returns Nothing, which is 0 for a Long, before any response exists.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the Web Request and Web Response objects.
    ''' </summary>
    Public Sub getWebRequest()

        Dim proxy As ElvaRiaPackageUtil.CvNetEx = Nothing
        Try
            proxy = New ElvaRiaPackageUtil.CvNetEx

            Me.address = Me.address.Replace("\", "/").Replace("http://", "")

            webReq = WebRequest.Create("http://" & Me.address)

            webReq.Proxy = proxy.GetCurrentProxy()

            webReq.Headers("UserAgent") = "ElvaRia"
            ' The timeout is kept in seconds, but WebRequest takes milliseconds, so 30 becomes
            ' 30000.
            webReq.Timeout = Me.timeOut * 1000
            resp = webReq.GetResponse()
            contLength = resp.ContentLength
            dlStream = resp.GetResponseStream
        Catch webEx As WebException
            ' Failures are sorted by message text into ContentLength codes: -2 timed out, -3
            ' connection closed, -4 HTTP 403, -5 HTTP 407, and -1 for anything else. The -2 case
            ' leaves LastError as it was. IndexOf > 0 matches only when the text does not start
            ' the message.
            If webEx.Message.IndexOf("timed-out") > 0 Then
                Me.contLength = -2
            ElseIf webEx.Message.IndexOf("underlying connection was closed") > 0 Then
                Me.contLength = -3
                lsterror = "Cannot connect to the web address " & WebAddress & "." & vbCrLf & vbCrLf & "Error: " & webEx.Message & vbCrLf & vbCrLf &
                 "Please check that you have an Internet connection (try browsing the Internet) or check your Proxy Server Settings in the ElvaRia Manager under Tools -> Options."
            ElseIf webEx.Message.IndexOf("(403) Forbidden") > 0 Then

                Me.contLength = -4
                lsterror = "You do not have permission to access this website. Please contact ElvaRia to add your IP address to the allowed list."
            ElseIf webEx.Message.IndexOf("(407)") > 0 Then
                Me.contLength = -5
                lsterror = "Your proxy server has asked for authentication. Please enter your proxy username and password under Tools->Options in the Library Manager"
            Else
                Me.contLength = -1
                lsterror = webEx.Message
            End If
        Catch ex As Exception
            Me.contLength = -1
            lsterror = ex.Message
        Finally
            If proxy IsNot Nothing Then proxy.Dispose()
            ' Cleared in Finally, so IsConnecting turns False after success and failure alike.
            Me.blConnecting = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens a thread to run the download of the file. Returns the number of bytes read.
    ''' </summary>
    Public Function writeToStream(ByVal fileName As String, Optional ByRef blThreaded As Boolean = True) As Long
        Me.fileName = fileName

        ' Expects getWebRequest to have opened a response first. The threaded form returns 0 at
        ' once, and callers follow the download through IsDownloading, ReceivedBytes and Progress.
        If blThreaded Then
            Abort()
            Me.blDownloading = True
            thLoad = New Threading.Thread(New Threading.ThreadStart(AddressOf writeToStream))
            thLoad.Start()
        Else
            Me.blDownloading = True
            Me.writeToStream()
            Return ReceivedBytes
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes to a stream and saves it to a file.
    ''' </summary>
    Public Sub writeToStream()
        Dim buffer(1024) As Byte
        Dim sz As Integer
        Dim fStream As System.IO.FileStream
        Dim prgsPos As Long = 0
        Dim prgsCount As Integer = 0

        fStream = Nothing

        Try
            fStream = New System.IO.FileStream(Me.fileName & ".part", IO.FileMode.Create)
        Catch ex As Exception

        End Try


        ' Takes the body from the response when no stream is held yet.
        If dlStream Is Nothing AndAlso resp IsNot Nothing Then
            dlStream = resp.GetResponseStream()
        End If

        Try
            Me.bytesRead = 0
            ' Reads in 1024-byte chunks until Read returns 0, counting each chunk both in this
            ' connection and in the shared total.
            Do
                sz = dlStream.Read(buffer, 0, 1024)
                fStream.Write(buffer, 0, sz)
                bytesRead += sz
                Me.webAddrDetails.AddBytesRead += sz
            Loop While sz <> 0
            dlStream.Close()

            ' Flush the data in the file stream.
            fStream.Flush()
            fStream.Close()

            Try
                ' The body goes to name.part and is copied over the target only after the whole
                ' stream has been read, so a download that stops partway never replaces an
                ' existing file.
                IO.File.Copy(Me.fileName & ".part", Me.fileName, True)
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ' Takes this download's bytes back out of the shared total, so TotalProgress does not
            ' count a transfer that failed.
            Me.webAddrDetails.AddBytesRead -= Me.bytesRead

            Try
                ' Close the file stream and the web stream.
                fStream.Close()
                dlStream.Close()
            Catch
            End Try
            Try
                IO.File.Delete(Me.fileName & ".part")
            Catch
            End Try
        End Try
        Try
            ' The .part file is deleted on every path; on success this happens after the copy.
            IO.File.Delete(Me.fileName & ".part")
        Catch ex As Exception

        End Try
        blDownloading = False
    End Sub

    ''' <summary>
    ''' Stops the worker thread, if there is one, and clears both phase flags, so Progress reports 0
    ''' until a new phase starts.
    ''' </summary>
    Public Sub Abort()
        If thLoad IsNot Nothing Then
            Try
                thLoad.Abort()
            Catch
            End Try
        End If
        Me.blDownloading = False
        Me.blConnecting = False
    End Sub

    Public ReadOnly Property WebRequest() As WebRequest
        Get
            Return Me.webReq
        End Get
    End Property

    Public ReadOnly Property WebResponse() As WebResponse
        Get
            Return Me.resp
        End Get
    End Property
End Class

Public Class WebAddressDetails

    Private srvName As String
    Private address As String
    Private usrName As String
    Private psword As String

    Private totalBytesRead As Long
    Private totalBytesToRead As Long
    Public Sub New()

    End Sub

    Public Sub New(ByVal address As String)
        Me.address = address
        ' A Nothing address gives an empty ServerName rather than reaching Regex.Replace.
        If address Is Nothing Then
            srvName = ""
        Else
            srvName = [System].Text.RegularExpressions.Regex.Replace(address, "Url,@""^([a-zA-Z]+:\/\/)?([^\/]+)\/.*?$"",""$2""", "")
        End If
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Name of the Web Site
    ''' </summary>
    Public Property ServerName() As String
        Get
            ServerName = srvName
        End Get
        Set(ByVal value As String)
            srvName = value
        End Set
    End Property

    ''' <summary>
    ''' Address in name only (no http://)
    ''' </summary>
    Public Property WebAddress() As String
        Get
            WebAddress = address
        End Get
        Set(ByVal value As String)
            address = value
        End Set
    End Property

    ''' <summary>
    ''' The user name required to logon to the site (if any).
    ''' </summary>
    Public Property UserName() As String
        Get
            UserName = usrName
        End Get
        Set(ByVal value As String)
            usrName = value
        End Set
    End Property

    ''' <summary>
    ''' The password required to logon to the site (if any)
    ''' </summary>
    Public Property Password() As String
        Get
            Password = psword
        End Get
        Set(ByVal value As String)
            psword = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Check to see if we can logon to the site.
    ''' </summary>
    Public Function TestConnection() As Boolean
        Return True
    End Function

    Public Overridable Property BytesToRead() As Long
        Get
            Return Me.totalBytesToRead
        End Get
        Set(ByVal value As Long)
            Me.totalBytesToRead = value
        End Set
    End Property
    Public Overridable Property AddBytesRead() As Long
        Get
            Return totalBytesRead
        End Get
        Set(ByVal value As Long)
            Me.totalBytesRead = value
        End Set
    End Property

    ''' <summary>
    ''' Percentage of the shared total: 300 of 1200 bytes gives 25. A zero target returns 0 instead
    ''' of dividing, and overshoot is clamped to 100.
    ''' </summary>
    Public Overridable Function TotalProgress() As Long
        If Me.totalBytesToRead = 0 Then Return 0
        If CInt((Me.totalBytesRead / Me.totalBytesToRead) * 100) > 100 Then
            Return 100
        Else
            Return CInt((Me.totalBytesRead / Me.totalBytesToRead) * 100)
        End If
    End Function

End Class
