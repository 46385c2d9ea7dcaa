Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The library manager's command socket to the ElvaRia library server (port 9053): a request is
''' "&lt;command&gt;|DOMAIN\user@machine", the answer comes back chain-XORed. Command 20 asks for the free
''' space of the server's data folder in bytes.
''' </summary>
Public Class SyncSocket
    Private Const Port As Integer = 9053
    Private ReadOnly _serverIP As String
    Private ReadOnly _dataPath As String

    Public Sub New(ByVal serverIP As String, ByVal dataPath As String)
        _serverIP = serverIP
        _dataPath = dataPath
    End Sub

    ''' <summary>The server's free space in bytes as text; "" when the server cannot be reached.</summary>
    Public Function StartConnection20() As String
        Try
            Using client As New TcpClient()
                client.SendTimeout = 10000
                client.ReceiveTimeout = 10000
                client.Connect(Net.IPAddress.Parse(_serverIP), Port)
                Dim data As Byte() = Encoding.ASCII.GetBytes("20|" + Environment.UserDomainName + "\" + Environment.UserName + "@" + Environment.MachineName)
                client.GetStream().Write(data, 0, data.Length)
                Dim received As Byte() = New Byte(102400) {}
                Dim length As Integer = client.GetStream().Read(received, 0, received.Length)
                For i As Integer = length - 1 To 1 Step -1
                    received(i) = received(i) Xor received(i - 1)
                Next
                Return Encoding.ASCII.GetString(received, 0, length)
            End Using
        Catch ex As Exception
            CaptureAndConvert.Utilities.Logger.Log(ex.ToString)
            Return ""
        End Try
    End Function
End Class
