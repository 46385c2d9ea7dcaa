Imports System.IO
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports System.Windows.Forms
Imports ElvaRia.Tracking
Imports Xunit

Namespace ElvaRiaTrackingTests

    ''' <summary>Tests that run the tracks host stand-in on its fixed port run one at a time.</summary>
    <CollectionDefinition("ElvaRia tracks host", DisableParallelization:=True)>
    Public Class TracksHostCollection
    End Class

    ''' <summary>
    ''' The TracksHost stand-in (047's RemoteTracksManager) in its own process on 127.0.0.1:24701, and this process's
    ''' loopback callback channel, through which the host calls the managers' and listeners' handlers. The tracking
    ''' background thread is allowed to run (as 038 does at start); it ends when the test has disposed what it made
    ''' (the last Unregister stops it at once). Whatever is left is disposed (UnregisterAll), and then its thread is
    ''' given its 2 s round to see Stopping, so that it cannot run on beside the next test's.
    ''' </summary>
    Public NotInheritable Class TracksHostScope
        Implements IDisposable

        Public Const Port As Integer = 24701
        Public Const Url As String = "tcp://127.0.0.1:24701/RemoteTracksManager.rem"
        Private Shared _channel As TcpChannel
        Private _host As Process
        Private ReadOnly _options As String

        ''' <param name="options">After the port on the host's command line (--service: 038's upload service track).</param>
        Public Sub New(Optional options As String = "")
            _options = options
            SyncLock GetType(TracksHostScope)
                If _channel Is Nothing Then
                    Dim props As New Hashtable From {{"port", 0}, {"bindTo", "127.0.0.1"}, {"machineName", "127.0.0.1"}, {"name", "elvaria-tracking-tests"}}
                    _channel = New TcpChannel(props, New BinaryClientFormatterSinkProvider(), New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = TypeFilterLevel.Full})
                    ChannelServices.RegisterChannel(_channel, False)
                End If
            End SyncLock
            TrackingServices.Stopping = False
            StartHost()
        End Sub

        Public Sub StartHost()
            Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TracksHost.exe"), Port & " " & _options) With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            _host = Process.Start(info)
            Dim ready = _host.StandardOutput.ReadLineAsync()
            Assert.True(ready.Wait(20000) AndAlso ready.Result IsNot Nothing AndAlso ready.Result.StartsWith("ready"), "tracks host did not start")
        End Sub

        ''' <summary>Types a line into the host (a service track value with --service).</summary>
        Public Sub Send(line As String)
            _host.StandardInput.WriteLine(line)
        End Sub

        Public Sub StopHost()
            If _host IsNot Nothing AndAlso Not _host.HasExited Then
                _host.Kill()
                _host.WaitForExit(10000)
            End If
            _host = Nothing
        End Sub

        ''' <summary>Waits (pumping the UI thread) until done() holds, at most 20 s.</summary>
        Public Shared Function WaitUntil(done As Func(Of Boolean)) As Boolean
            Dim until = DateTime.Now.AddSeconds(20)
            While Not done() AndAlso DateTime.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            Return done()
        End Function

        Public Shared Sub StopTracking()
            If Not TrackingServices.Stopping Then
                TrackingServices.UnregisterAll()
                Threading.Thread.Sleep(2500)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            StopTracking()
            StopHost()
        End Sub
    End Class

End Namespace
