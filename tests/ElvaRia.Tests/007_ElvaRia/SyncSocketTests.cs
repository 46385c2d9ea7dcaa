using System;
using System.IO;
using System.Linq;
using System.Net;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Controllers;
using Xunit;

namespace ElvaRia.Tests.LibraryClient
{
    public class SyncSocketTests
    {
        private static readonly IPEndPoint Closed = new IPEndPoint(IPAddress.Loopback, ElvaRia.Stubs.LibraryServer.LibraryServerStandIn.FreePort());

        [Fact]
        public void GetDataStream_sends_the_ascii_request_and_reads_the_reply_to_the_close()
        {
            using (var server = LibraryServerHost.Start())
            {
                var socket = new SyncSocket(null) { DomainName = "LAB", UserName = "J\u00f6rg", MachineName = "PC1" };
                using (var stream = socket.GetDataStream(new IPEndPoint(IPAddress.Loopback, server.Port), 39, "p=AB12"))
                {
                    var url = XmlFormatter.Load<OnlineUrl>(stream);
                    Assert.Equal("http://127.0.0.1/play/AB12", url.Url);
                }
                socket.GetDataStream(new IPEndPoint(IPAddress.Loopback, server.Port), 38, null).Dispose();
                Assert.Equal(new[] { "39|LAB\\J?rg@PC1|p=AB12", "38|LAB\\J?rg@PC1" }, server.Requests);
            }
        }

        [Fact]
        public void GetDataFile_writes_the_reply_to_a_temporary_file()
        {
            using (var server = LibraryServerHost.Start())
            {
                string path = new SyncSocket(null).GetDataFile(new IPEndPoint(IPAddress.Loopback, server.Port), 38, null);
                try
                {
                    Assert.Equal(IoUtil.GetTypeStorageDirPath(typeof(SyncSocket)), Path.GetDirectoryName(path));
                    using (var stream = File.OpenRead(path))
                        Assert.True(XmlFormatter.Load<SsoUrl>(stream).Available);
                }
                finally
                {
                    File.Delete(path);
                }
            }
        }

        [Fact]
        public void An_unreachable_endpoint_is_unavailable_and_throws_WebException_without_leaving_a_file()
        {
            var socket = new SyncSocket(null);
            string dir = IoUtil.GetTypeStorageDirPath(typeof(SyncSocket));
            int files = Directory.GetFiles(dir).Length;
            Assert.False(socket.IsAvailable(Closed));
            Assert.Throws<WebException>(() => socket.GetDataStream(Closed, 38, null));
            Assert.Throws<WebException>(() => socket.GetDataFile(Closed, 38, null));
            Assert.Equal(files, Directory.GetFiles(dir).Length);
        }

        [Fact]
        public void IsAvailable_and_GetAvailableAddressByName_probe_without_sending()
        {
            using (var server = LibraryServerHost.Start())
            {
                var socket = new SyncSocket(null);
                Assert.True(socket.IsAvailable(new IPEndPoint(IPAddress.Loopback, server.Port)));
                Assert.Equal(IPAddress.Loopback, socket.GetAvailableAddressByName("localhost", server.Port));
                Assert.Null(socket.GetAvailableAddressByName("localhost", Closed.Port));
                Assert.Empty(server.Requests);
            }
        }
    }
}
