// Stand-in for the ElvaRia library server: hosts LibraryServerService at
// net.tcp://127.0.0.1:WCFPORT/LibraryServerService (no security) and listens on 127.0.0.1:PORT for the
// command socket (request "cmd|domain\user@machine|query" in ASCII, answer written, then the connection
// closed). Command 38 answers <ssoUrl available=".." url="SsoUrl?user=domain\user"/>, command 39 with
// query "p=CODE" answers <ssoUrl source="Online" url="OnlineBaseUrl + CODE"/> for a record with that
// tracking code; anything else is closed without an answer. An empty connection (a probe) is just closed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Text;
using System.Threading;
using System.Xml.Serialization;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Client.Controllers;

namespace ElvaRia.Stubs.LibraryServer
{
    public class LibraryServerStandIn : IDisposable
    {
        private readonly TcpListener _listener;
        private readonly Thread _thread;
        private readonly ServiceHost _host;
        private readonly object _lock = new object();

        public LibraryServerData Data { get; private set; }

        public LibraryServerService Service { get; private set; }

        /// <summary>The command socket's port.</summary>
        public int Port { get; private set; }

        /// <summary>The WCF service address (the hostUri of LibraryServerServiceProxyClient).</summary>
        public Uri ServiceUri { get; private set; }

        /// <summary>The command requests received, as the raw bytes' ASCII text (probes not included).</summary>
        public List<string> Requests { get; } = new List<string>();

        /// <summary>Connections accepted, probes included.</summary>
        public int Connections { get; private set; }

        public LibraryServerStandIn(LibraryServerData data, int port, int wcfPort)
        {
            Data = data;
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            if (wcfPort >= 0)
            {
                Service = new LibraryServerService(data);
                ServiceUri = new Uri("net.tcp://127.0.0.1:" + (wcfPort == 0 ? FreePort() : wcfPort) + "/LibraryServerService");
                _host = new ServiceHost(Service);
                _host.AddServiceEndpoint(typeof(ILibraryServerService), new NetTcpBinding(SecurityMode.None), ServiceUri);
                _host.Open();
            }
            _thread = new Thread(Listen) { IsBackground = true, Name = "LibraryServer command socket" };
            _thread.Start();
        }

        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        private void Listen()
        {
            while (true)
            {
                Socket socket;
                try { socket = _listener.AcceptSocket(); }
                catch { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(socket));
            }
        }

        private void Serve(Socket socket)
        {
            try
            {
                lock (_lock) Connections++;
                socket.ReceiveTimeout = 5000;
                var buffer = new byte[65536];
                int n = socket.Receive(buffer);
                if (n <= 0)
                    return;
                string request = Encoding.ASCII.GetString(buffer, 0, n);
                lock (_lock) Requests.Add(request);
                byte[] answer = Answer(request.Split(new[] { '|' }, 3));
                if (answer != null)
                    socket.Send(answer);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("LibraryServer stand-in: " + ex.Message);
            }
            finally
            {
                try { socket.Shutdown(SocketShutdown.Both); } catch { }
                socket.Close();
            }
        }

        private byte[] Answer(string[] parts)
        {
            string user = parts.Length > 1 ? parts[1].Split('@')[0] : "";
            string query = parts.Length > 2 ? parts[2] : "";
            switch (parts[0])
            {
                case "38":
                    if (string.IsNullOrEmpty(Data.SsoUrl))
                        return null;
                    return Xml(new SsoUrl { Available = Data.SsoAvailable, Url = Data.SsoUrl + "?user=" + Uri.EscapeDataString(user) });
                case "39":
                    string code = query.StartsWith("p=") ? query.Substring(2) : null;
                    var record = Data.Records.FirstOrDefault(r => !string.IsNullOrEmpty(code) && r.TrackingCode == code);
                    if (record == null || string.IsNullOrEmpty(Data.OnlineBaseUrl))
                        return null;
                    return Xml(new OnlineUrl { Source = OnlineUrlSources.ONLINE, Url = Data.OnlineBaseUrl + code });
                default:
                    return null;
            }
        }

        private static byte[] Xml<T>(T value)
        {
            using (var stream = new MemoryStream())
            {
                new XmlSerializer(typeof(T)).Serialize(stream, value);
                return stream.ToArray();
            }
        }

        public void Dispose()
        {
            _listener.Stop();
            if (_host != null)
            {
                try { _host.Close(); } catch { _host.Abort(); }
            }
        }
    }
}
