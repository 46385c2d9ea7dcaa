// Stand-in for the ElvaRia Online upload service's tracks server (the service that publishes its progress
// tracks is not in the tree). It marshals part 047's real ElvaRia.Tracking.RemoteTracksManager as
// tcp://127.0.0.1:<port>/RemoteTracksManager.rem on a loopback TcpChannel (full type filter, so clients can pass
// their handlers) and serves until it is stopped or its standard input reads "quit" (a closed standard input, as
// for a background job, does not stop it). Prints "ready <url>" once listening.
// Usage: mono TracksHost.exe [port]   (default 24700)
using System;
using System.Collections;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Serialization.Formatters;
using ElvaRia.Tracking;

namespace TracksHost
{
    public static class Program
    {
        public const int DefaultPort = 24700;
        public const string ObjectUri = "RemoteTracksManager.rem";

        public static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : DefaultPort;
            var props = new Hashtable { { "port", port }, { "bindTo", "127.0.0.1" }, { "machineName", "127.0.0.1" }, { "name", "tracks-host" } };
            var channel = new TcpChannel(props, new BinaryClientFormatterSinkProvider(),
                new BinaryServerFormatterSinkProvider { TypeFilterLevel = TypeFilterLevel.Full });
            ChannelServices.RegisterChannel(channel, false);
            var manager = new RemoteTracksManager();
            RemotingServices.Marshal(manager, ObjectUri);
            Console.WriteLine("ready tcp://127.0.0.1:{0}/{1}", port, ObjectUri);
            string line;
            while ((line = Console.ReadLine()) == null || line.Trim() != "quit")
            {
                if (line == null)
                    System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
            TrackingServices.Stopping = true;
            RemotingServices.Disconnect(manager);
            ChannelServices.UnregisterChannel(channel);
            return 0;
        }
    }
}
