Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports System.Windows.Forms
Imports OBLETRA
Imports Xunit

Namespace OBLETRATests

    ''' <summary>Remote progress tracks over .NET Remoting on a loopback TcpChannel, and their list view.</summary>
    Public Class TrackingTests

        <Fact>
        Public Sub RemoteProviderUpdatesTrackListedByManager()
            Dim props As New Hashtable From {{"port", 0}, {"bindTo", "127.0.0.1"}, {"machineName", "127.0.0.1"}, {"name", "obletra-tracks"}}
            Dim channel As New TcpChannel(props, Nothing, New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = TypeFilterLevel.Full})
            ChannelServices.RegisterChannel(channel, False)
            Dim manager As New TrackManager()
            RemotingServices.Marshal(manager, "TrackManager")
            Try
                Dim uri = DirectCast(channel.ChannelData, ChannelDataStore).ChannelUris(0) & "/TrackManager"
                Dim remote = TrackManagerAccessor.Manager(uri)
                Assert.Equal("echo", remote.Echo())

                Dim provider = remote.CreateProvider("Upload lecture 1", "Upload", 0, 200, 50, "Starting")
                provider.Value = 150
                Dim listener = remote.GetListeners().Single()
                Assert.Equal("Upload lecture 1", listener.Name)
                Assert.Equal("Upload", listener.Category)
                Assert.Equal(150, listener.Value)
                Assert.Equal("Starting", listener.Status)
                Assert.Equal(150, remote.GetListenerByID(listener.ID).Value)

                DirectCast(provider, IDisposable).Dispose()
                Dim until = Now.AddSeconds(5)
                While remote.GetListeners().Length > 0 AndAlso Now < until
                    Threading.Thread.Sleep(50)
                End While
                Assert.Empty(remote.GetListeners())
            Finally
                RemotingServices.Disconnect(manager)
                ChannelServices.UnregisterChannel(channel)
            End Try
        End Sub

        <Fact>
        Public Sub TrackViewListsTracksOfItsFilterWithProgress()
            Dim manager As New TrackManager()
            Using view As New TrackView() With {.Filter = "^Upload$"}
                view.AddTrack(DirectCast(manager.CreateProvider("Upload lecture 1", "Upload", 0, 200, 50, "Uploading"), ITrackListener))
                view.AddTrack(DirectCast(manager.CreateProvider("Download lecture 2", "Download"), ITrackListener))

                Dim list = DirectCast(view.Controls("ListView"), ListView)
                Assert.Equal(1, list.Items.Count)
                Assert.Equal({"Upload lecture 1", "Upload", "25.00%", "Uploading"},
                             list.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(4).Select(Function(s) s.Text))
            End Using
        End Sub

    End Class

End Namespace
