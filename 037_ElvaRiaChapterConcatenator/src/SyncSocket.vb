Imports System
Imports System.Data
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Net.Sockets
Imports System.IO
Imports System.Net

Imports CaptureAndConvert
Imports ElvaRia.DVR
Imports ElvaRiaPackageUtil.Log

Public Class SyncSocket

#Region "Declare Variable"
    ''' <summary>
    ''' Every connection made by ConnectToServer uses this port; being Shared, a change affects all
    ''' instances.
    ''' </summary>
    Private Shared port As Int32 = 9053
    ''' <summary>
    ''' Shared, so it is read from MainForm.DataPath once when the type is first used, and later
    ''' changes to DataPath are not seen here.
    ''' </summary>
    Private Shared AppPath As String = MainForm.DataPath
    Public CVVideoForm As Object
    Private RequestType As String
    Private videoid As String
    Private client As Socket
    ''' <summary>
    ''' Set False before each connect and True once Connect returns; ConnectionTimeOutCheck polls it
    ''' from another thread to decide whether to close the socket.
    ''' </summary>
    Private m_IsConnected As Boolean = False
    ''' <summary>
    ''' Copied from MainForm.serverIP when the instance is created and settable through
    ''' LibraryServerIP; only StartConnection41 and StartConnection42 connect through this value,
    ''' while the other requests read MainForm.serverIP on each call.
    ''' </summary>
    Private _serverIP As String = MainForm.serverIP
    Public Property LibraryServerIP() As String
        Get
            Return _serverIP
        End Get
        Set(ByVal value As String)
            _serverIP = value
        End Set
    End Property
    Private fileLength As Integer

    ''' <summary>
    ''' StartConnectionUpdate returns CouldNotConnect, DownloadSuccessful, DownloadFailed,
    ''' NoUpdateAvailable or NoAuthorization from this set.
    ''' </summary>
    Public Const IncorrectPassword As Integer = 0
    Public Const CorrectPassword As Integer = 1
    Public Const LessonDeleted As Integer = 2
    Public Const CouldNotConnect As Integer = 3
    Public Const DownloadSuccessful As Integer = 4
    Public Const DownloadFailed As Integer = 5
    Public Const NoUpdateAvailable As Integer = 6
    Public Const NoAuthorization As Integer = 7

#End Region
#Region "Declare function"

    ''' <summary>
    ''' Returns the ServerIP value from HKEY_LOCAL_MACHINE, or Nothing when the key cannot be opened
    ''' or reading it fails.
    ''' </summary>
    Private Shared Function readRegistry() As String
        Dim rk As Microsoft.Win32.RegistryKey = Nothing
        Try
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia")
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{31876D58-A57E-4930-B331-92FB94E77CE6}")
        End Try
        ' The second attempt runs only when the first left rk unset, either because the key is
        ' absent or because opening it threw.
        If rk Is Nothing Then
            Try
                rk = Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia")
            Catch ex As Exception
                LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{AA903584-67D2-47A6-9DF2-220647DE77CA}")
            End Try
        End If
        Try
            ' The key is opened again here instead of reusing rk; a failure at this step is shown
            ' to the user in a critical message box rather than logged, and Nothing is returned.
            If Not rk Is Nothing Then Return CStr(Registry.LocalMachine.OpenSubKey("Software\\ElvaRia\\ElvaRia").GetValue("ServerIP"))
        Catch ex As Exception
            MsgBox("ElvaRia encountered an error while accessing the IP address. Error: -2161" + vbCr + vbCr + _
                    "Please contact your system administrator." + vbCr + vbCr + _
                    "For more information please visit: http://" + Resources.LocalWebSite + "/support/", MsgBoxStyle.Critical, "ElvaRia")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on its own thread while ConnectToServer waits in Connect. A tick is 100 ns, so
    ''' 2,000,000,000 ticks gives a 200-second window in which it loops on m_IsConnected. If the
    ''' connect still has not succeeded by then, it closes the socket and clears the shared client
    ''' field.
    ''' </summary>
    Private Sub ConnectionTimeOutCheck()
        Try
            Dim endTime As Long = DateTime.Now.Ticks + 2000000000
            While DateTime.Now.Ticks < endTime
                If m_IsConnected Then Exit While
            End While
            ' client.Connected is checked as well because m_IsConnected is set only after Connect
            ' returns, which leaves a short gap.
            If Not m_IsConnected AndAlso client IsNot Nothing AndAlso Not (client.Connected) Then
                client.Close()
                client = Nothing
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{2DC68578-2FB5-48DE-A004-C87B481AC1AB}")
        End Try
    End Sub

    ''' <summary>
    ''' Takes an IPv4 address string, passed as Object, and returns the connected socket, which is
    ''' also the client field. It returns Nothing when parsing or connecting fails, and any socket
    ''' already in the field is shut down first. Send and receive each time out after 10,000 ms, so
    ''' every later Receive in this class throws if the server stays silent for 10 seconds.
    ''' </summary>
    Private Function ConnectToServer(ByVal serverIp As Object) As Socket
        Try
            Dim ipa As System.Net.IPAddress = System.Net.IPAddress.Parse(CStr(serverIp))
            Dim ipe As New IPEndPoint(ipa, port)
            If client IsNot Nothing Then CloseConnection(client)
            client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 10000)
            client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 10000)
            ' Reset before the watcher starts; a True left over from an earlier call would make
            ' the watcher exit at once and never guard this attempt.
            m_IsConnected = False
            Dim connectionThread As New Threading.Thread(New Threading.ThreadStart(AddressOf ConnectionTimeOutCheck))
            connectionThread.Priority = Threading.ThreadPriority.Normal
            Try
                connectionThread.Start()
                ' Blocks until the connection is made or fails; failures are handled by the catch
                ' below.
                client.Connect(ipe)
                m_IsConnected = True
            Catch ex As Exception
                LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{03E570BD-B483-4608-BF76-3D914B1B2338}")
                ' Stops the watcher so it does not keep polling for the rest of its 200-second
                ' window.
                connectionThread.Abort()
                ' client may already be Nothing if the watcher cleared it.
                If client IsNot Nothing Then client.Close()
                Return Nothing
            End Try
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{5CA7754B-4F03-45B4-BD00-B3DBFC53D667}")
            Return Nothing
        End Try
        ' Returns the field itself; callers assign the result back to client, so both name the
        ' same socket.
        Return client
    End Function

    ''' <summary>
    ''' Takes the variable ByRef so it is set to Nothing after closing, which for the client field
    ''' clears the shared state. Errors are only logged, so callers can call it unconditionally,
    ''' including with Nothing.
    ''' </summary>
    Private Sub CloseConnection(ByRef client As Socket)
        Try
            If Not client Is Nothing Then
                client.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                client.Close()
                client = Nothing
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{1AAD227E-07E6-4022-AB5B-9AE2A89478C3}")
        End Try
    End Sub

    Public Function StartConnection13() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = ""
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("13|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            ' Decrypt changes the first length bytes in place, and GetString reads only those
            ' bytes.
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{3A3335BF-5F56-4752-8595-CD5E22A03439}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same exchange as StartConnection13 with request code 18; returns an empty string on failure.
    ''' </summary>
    Public Function StartConnection18() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = ""
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("18|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{CD0CD8F4-E902-43E8-829F-25371D754336}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same exchange with request code 19; an empty string means connecting or a socket step
    ''' failed.
    ''' </summary>
    Public Function StartConnection19() As String
        Dim result As String = ""
        client = ConnectToServer(MainForm.serverIP)
        If client Is Nothing Then Return ""
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("19|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{0A5CDA69-BC0C-40B2-A85B-C47C6C068739}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same exchange with request code 20 and an empty-string fallback.
    ''' </summary>
    Public Function StartConnection20() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = ""
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("20|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{D3A30D1E-0208-4EBF-AC33-AE9ACF8814F0}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Same exchange with code 28, but the fallback on failure is "0" instead of an empty string,
    ''' so a failure reads the same as a server reply of "0".
    ''' </summary>
    Public Function StartConnection28() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = "0"
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("28|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{BA609878-4042-45DB-9876-61EB04F46205}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same exchange with code 29 and the "0" fallback.
    ''' </summary>
    Public Function StartConnection29() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = "0"
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("29|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{38BDC119-4958-481C-9CD1-66CF369E4D4E}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same exchange with code 30 and the "0" fallback.
    ''' </summary>
    Public Function StartConnection30() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = "0"
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("30|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{DDA1DC0E-CEA5-498F-ADEF-891ACE733715}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same exchange with code 33 and the "0" fallback.
    ''' </summary>
    Public Function StartConnection33() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = "0"
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("33|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{F794A790-A9F5-4125-AC7C-3D129009F9D0}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same exchange with code 34 and the "0" fallback.
    ''' </summary>
    Public Function StartConnection34() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = "0"
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("34|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{E0B325EC-9E8B-4DBA-99E1-AA61F1A9F0B5}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Same exchange with request code 21 and an empty-string fallback.
    ''' </summary>
    Public Function StartConnection21() As String
        client = ConnectToServer(MainForm.serverIP)
        Dim result As String = ""
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("21|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{2065F959-61B8-4D2C-83ED-127C5CE75A85}")
            CloseConnection(client)
            Return result
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Connect to Server by SendKey and checking results
    ''' </summary>
    ''' <returns>Result from Socket Server</returns>
    Friend Function StartConnection37() As String
        ' Stays String.Empty if connecting or any socket step fails.
        Dim result As String = String.Empty
        client = ConnectToServer(MainForm.serverIP)
        If client Is Nothing Then Return result
        Try
            Dim data As Byte() = Encoding.ASCII.GetBytes("37|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim received As Byte() = New Byte(102400) {}
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            Dim receivedResult As String = System.Text.Encoding.ASCII.GetString(received, 0, length)
            ' Three outcomes: "Not Found" in any letter case becomes Nothing, exactly "Empty
            ' Value" (case-sensitive compare) becomes String.Empty, and any other text is returned
            ' as received. Callers can therefore tell a missing value, Nothing, from text.
            If String.Compare(receivedResult, "Not Found", True) = 0 Then
                result = Nothing
            ElseIf String.Compare(receivedResult, "Empty Value") = 0 Then
                result = [String].Empty
            Else
                result = receivedResult
            End If
            received = Nothing
            CloseConnection(client)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{7B2E4C91-3F6A-4D8E-9A15-C2D84E6F0B37}")
            CloseConnection(client)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Connect to Server by SendKey and check results
    ''' </summary>
    Public Function StartConnection40() As String
        ' Stays "0" if connecting or any socket step fails.
        Dim result As String = "0"
        Dim data As Byte() = Nothing
        Dim received As Byte() = New Byte(102400) {}
        Try
            client = ConnectToServer(MainForm.serverIP)
            If client Is Nothing Then Return result
            data = Encoding.ASCII.GetBytes("40|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            result = System.Text.Encoding.ASCII.GetString(received, 0, length)
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{C025D5C2-A6F3-4DCC-B8F2-5AD92207864F}")
        Finally  'Ensure socket is closed and buffers are cleaned up
            ' Runs on every exit, including the early Return after a failed connect, where client
            ' is Nothing and CloseConnection does nothing.
            CloseConnection(client)

            received = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the integer the server sends, or -2 when the connection or any step fails, including
    ''' a reply CInt cannot parse. It returns -3 when the reply is empty, for example when the
    ''' server closes without sending and Receive returns 0. The receive buffer holds 1,025 bytes.
    ''' </summary>
    Public Function StartConnection41() As Integer
        Dim result As Integer = -2
        Dim data As Byte() = Nothing
        Dim received As Byte() = New Byte(1024) {}
        Try
            ' Connects through _serverIP (LibraryServerIP), not MainForm.serverIP.
            client = ConnectToServer(_serverIP)
            If client Is Nothing Then Return result
            data = Encoding.ASCII.GetBytes("41|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            Dim sresult As String = System.Text.Encoding.ASCII.GetString(received, 0, length)
            If String.IsNullOrEmpty(sresult) Then
                ' GetString returns an empty string, not Nothing, for zero bytes, so every empty
                ' reply sets -3.
                If sresult IsNot Nothing Then
                    result = -3
                End If
            Else
                result = CInt(sresult)
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{EFD13D32-B4EE-42F2-B90A-70E1D2171896}")
        Finally  'Ensure socket is closed and buffers are cleaned up
            CloseConnection(client)

            received = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Defaults to 1 and keeps it when the server cannot be reached, the reply is empty or any step
    ''' fails, logging each case; otherwise it returns the integer the server sent.
    ''' </summary>
    Public Function StartConnection42() As Integer
        Dim result As Integer = 1
        Dim data As Byte() = Nothing
        Dim received As Byte() = New Byte(1024) {}
        Try
            client = ConnectToServer(_serverIP)
            If client Is Nothing Then
                LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "Unable to connect to the library server service. The local cache is enabled by default.", "{CEB096A4-FFC3-44B8-8332-72FF4E7DE5FD}")
                Return result
            End If
            data = Encoding.ASCII.GetBytes("42|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
            client.Send(data)
            Dim length As Integer = client.Receive(received)
            received = Me.Decrypt(received, length)
            Dim sresult As String = System.Text.Encoding.ASCII.GetString(received, 0, length)
            ' An empty reply is treated as a server that does not support request 42.
            If String.IsNullOrEmpty(sresult) Then
                If sresult IsNot Nothing Then
                    LoggerManager(Of GeneralLogger).RecordMessage(Nothing, "This current ElvaRia Publisher instance is connected to an older version of library server service that does not support this feature. The local cache is enabled by default.", "{30FCFAAE-E2F3-4D6E-A96A-0728BA35778A}")
                End If
            Else
                result = CInt(sresult)
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{647BC783-EAE4-487A-A8BD-995E19158742}")
        Finally  'Ensure socket is closed and buffers are cleaned up
            CloseConnection(client)

            received = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike the other requests, msg is sent exactly as given, and the reply is a file, not a
    ''' decoded string. The bytes are written unchanged, with no Decrypt pass, to
    ''' ElvaRiaUpdate\TEMPElvaRiaLibrary.exe under the application folder.
    ''' </summary>
    Public Function StartConnectionUpdate(ByVal msg As String) As Integer

        Dim bw As BinaryWriter = Nothing
        Dim fs As FileStream = Nothing
        client = ConnectToServer(MainForm.serverIP)
        If client Is Nothing Then Return CouldNotConnect
        Try
            'Create Temp directory to save TEMPElvaRiaLibrary file
            Directory.CreateDirectory(Application.StartupPath + "\ElvaRiaUpdate")
            Dim fileName As String = Application.StartupPath + "\ElvaRiaUpdate\TEMPElvaRiaLibrary.exe"
            ' Removes any earlier download first; FileMode.Create below would also truncate it.
            DeleteFile(fileName)
            Dim data As Byte() = Encoding.ASCII.GetBytes(msg)
            client.Send(data)
            'Create TEMPElvaRiaLibrary file
            fs = New FileStream(fileName, System.IO.FileMode.Create, FileAccess.Write)
            bw = New BinaryWriter(fs)
            Dim received As Byte() = New Byte(1024000) {}
            Dim numbytesrecv As Integer = client.Receive(received)
            ' A first read of 100 bytes or fewer, including 0 when the server closes at once, is
            ' taken as no update, and the empty file is removed.
            If numbytesrecv <= 100 Then
                'No update available
                bw.Close()
                DeleteFile(fileName)
                CloseConnection(client)
                Return NoUpdateAvailable
            End If
            Dim filesize As Int64 = numbytesrecv
            Dim percentdone As Integer
            ' Keeps reading chunks of up to 1,024,001 bytes until Receive returns 0, which happens
            ' when the server closes its side; ten seconds of silence throws instead and ends in
            ' DownloadFailed.
            While numbytesrecv > 0
                bw.Write(received, 0, numbytesrecv)
                filesize = filesize + numbytesrecv
                percentdone = CInt(filesize / 6144000 * 100)
                numbytesrecv = client.Receive(received)
            End While
            bw.Close()

            CloseStream(fs)

            fs = Nothing

            received = Nothing
            CloseConnection(client)
        Catch uaEx As UnauthorizedAccessException
            LoggerManager(Of GeneralLogger).RecordMessage(uaEx, Nothing, "{CB4EDF52-B8FB-4BD9-B527-61EC53BFD334}")
            If fs IsNot Nothing Then CloseStream(fs)
            If Not (IsNothing(bw)) Then bw.Close()
            CloseConnection(client)
            Return NoAuthorization

        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{DEB8BA40-8494-44D6-B11A-CEC081995A9E}")
            ' bw is closed only when fs exists, because bw is created right after fs.
            If fs IsNot Nothing Then
                CloseStream(fs)
                bw.Close()
            End If
            CloseConnection(client)
            Return DownloadFailed
        End Try
        Return DownloadSuccessful
    End Function

    ''' <summary>
    ''' Clears attributes such as ReadOnly first, since File.Delete fails on a read-only file; a
    ''' missing file is skipped and errors are only logged.
    ''' </summary>
    Private Sub DeleteFile(ByVal filename As String)
        Try
            If File.Exists(filename) Then
                File.SetAttributes(filename, FileAttributes.Normal)
                File.Delete(filename)
            End If
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{46D45F90-3DFC-4BA5-9A6B-D8B79D4F7ABD}")
        End Try
    End Sub

    ''' <summary>
    ''' Reverses a chained XOR in place. Walking from the end down to index 1, each byte is XORed
    ''' with the byte before it, which still holds its received value because lower indices have not
    ''' been changed yet; byte 0 stays as is. For received bytes 0x41, 0x03 the result is 0x41,
    ''' 0x42, which is "AB". With length 0 or 1 nothing changes, bytes past length are untouched,
    ''' and the same array is returned.
    ''' </summary>
    Private Function Decrypt(ByVal bytes() As Byte, length As Integer) As Byte()
        For i As Integer = length - 1 To 1 Step -1
            bytes(i) = bytes(i) Xor bytes(i - 1)
        Next
        Return bytes
    End Function
    ''' <summary>
    ''' Ignores Nothing and logs close errors instead of throwing, so cleanup paths can call it
    ''' without further checks.
    ''' </summary>
    Private Sub CloseStream(ByVal sm As Stream)
        Try
            If (sm IsNot Nothing) Then sm.Close
        Catch ex As Exception
            LoggerManager(Of GeneralLogger).RecordMessage(ex, Nothing, "{B94C4127-A66C-45E3-92A4-E63E62F1573E}")
        End Try
    End Sub
    ''' <summary>
    ''' Reads from an already connected socket, passed in separately from the client field, until
    ''' the peer closes it, then writes the decrypted bytes to filename. It returns False without
    ''' creating a file when the first read gets 0 bytes. FileMode.CreateNew throws if filename
    ''' already exists, and errors in the read loop reach the caller after the Finally cleanup.
    ''' </summary>
    Public Function RecieveDataFile(ByVal filename As String, ByVal client As Socket) As Boolean

        Dim received As Byte() = New Byte(102400) {}
        ' Each read asks for at most 65,536 bytes, which fits in the 102,401-byte buffer.
        Dim recv As Integer = client.Receive(received, 65536, SocketFlags.None)

        If recv = 0 Then
            CloseConnection(client)
            Return False
        End If


        Dim fs As New FileStream(filename, FileMode.CreateNew, FileAccess.Write)
        Dim bw As New BinaryWriter(fs)
        ' All data is collected in memory first because Decrypt links each byte to the one before
        ' it. It must run once over the whole stream; decrypting chunk by chunk would leave the
        ' first byte of each chunk without its link.
        Dim ms As New MemoryStream()
        Dim br As New BinaryReader(ms)

        Try
            While recv > 0
                ms.Write(received, 0, recv)
                recv = client.Receive(received, 65536, SocketFlags.None)
            End While

            ms.Seek(0, SeekOrigin.Begin)
            bw.Write(Decrypt(br.ReadBytes(CInt(ms.Length)), CInt(ms.Length)))
        Finally
            CloseStream(fs)

            Me.CloseStream(ms)

            received = Nothing

            ' Closes the socket passed in; since client is a ByVal parameter here, only this local
            ' copy is set to Nothing, not the caller's variable.
            CloseConnection(client)
        End Try
        Return True
    End Function
#End Region

End Class
