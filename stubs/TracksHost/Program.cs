// Stand-in for the ElvaRia Online upload service's tracks server (the service that publishes its progress
// tracks is not in the tree). It marshals part 047's real ElvaRia.Tracking.RemoteTracksManager as
// tcp://127.0.0.1:<port>/RemoteTracksManager.rem on a loopback TcpChannel (full type filter, so clients can pass
// their handlers) and serves until it is stopped or its standard input reads "quit" (a closed standard input, as
// for a background job, does not stop it). Prints "ready <url>" once listening.
// With --service it also stands in for the part of the upload service that 038 (the upload manager) reads: it creates
// the service's track (029's ServiceState.PROVIDER_CATEGORY/PROVIDER_NAME: ElvaRiaOnline, Service) over 047's
// TracksManager before "ready", and sets its values, each under its 029 type's full name as 038's receivers read them,
// from lines on standard input (the message runs to the end of the line; "-" for no link or log file; UpdateTime is now):
//   ServiceState <message>                                    the status line of 038's Summary (shown when it has text)
//   QueueState [<message>]                                    a queue change: 038 refreshes its Summary and queue
//   RecordState <record id> <direct link|-> [<message>]
//   ProcessState <chapter id> <progress 0..1> [<message>]
//   ProcessStates <chapter id> <progress 0..1> [<message>]    enters that chapter's state in the list and sets the list
//   ProcessError <id> <General|Record|Chapter|Resource|AudioChapter> <log file|-> [<message>]
// Usage: mono TracksHost.exe [port [--service]]   (default 24700)
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Serialization.Formatters;
using ElvaRia.Tracking;
using ElvaRia.Upload.Components.IPC.ServiceIPC;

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
            string url = string.Format("tcp://127.0.0.1:{0}/{1}", port, ObjectUri);
            var service = args.Length > 1 && args[1] == "--service" ? (TrackProvider)TracksManagerAccessor.Default.GetManager(url)
                .CreateProvider(ServiceState.PROVIDER_NAME, ServiceState.PROVIDER_CATEGORY, null) : null;
            Console.WriteLine("ready " + url);
            string line;
            while ((line = Console.ReadLine()) == null || line.Trim() != "quit")
            {
                if (line == null)
                    System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
                else if (service != null)
                    SetState(service, line);
            }
            TrackingServices.Stopping = true;
            RemotingServices.Disconnect(manager);
            ChannelServices.UnregisterChannel(channel);
            return 0;
        }

        private static readonly Dictionary<int, ProcessState> ProcessStateList = new Dictionary<int, ProcessState>();

        /// <summary>Sets the track value that a standard input line names (see the top of the file).</summary>
        private static void SetState(TrackProvider service, string line)
        {
            string rest = line.Trim(), type = Next(ref rest);
            try
            {
                ServiceState state;
                if (type == "ServiceState") state = new ServiceState();
                else if (type == "QueueState") state = new QueueState();
                else if (type == "RecordState") state = new RecordState { ID = int.Parse(Next(ref rest)), DirectLink = NextPath(ref rest) };
                else if (type == "ProcessState" || type == "ProcessStates")
                    state = new ProcessState { ID = int.Parse(Next(ref rest)), Progress = double.Parse(Next(ref rest), CultureInfo.InvariantCulture) };
                else if (type == "ProcessError")
                    state = new ProcessError { ID = int.Parse(Next(ref rest)), Object = (ProcessError.ErrorObject)Enum.Parse(typeof(ProcessError.ErrorObject), Next(ref rest), true), LogFilePath = NextPath(ref rest) };
                else throw new FormatException("no state type " + type);
                state.Message = rest;
                state.UpdateTime = DateTime.Now;
                if (type == "ProcessStates")
                {
                    ProcessStateList[((ProcessState)state).ID] = (ProcessState)state;
                    state = new ProcessStates { ProcessStateList = new Dictionary<int, ProcessState>(ProcessStateList), UpdateTime = state.UpdateTime };
                }
                service[state.GetType().FullName] = state;
                Console.WriteLine("set " + type);
            }
            catch (Exception ex) when (ex is FormatException || ex is ArgumentException || ex is OverflowException)
            {
                Console.WriteLine("not set: " + ex.Message);
            }
        }

        private static string Next(ref string rest)
        {
            string[] words = rest.Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
            rest = words.Length > 1 ? words[1].Trim() : string.Empty;
            return words.Length > 0 ? words[0] : string.Empty;
        }

        private static string NextPath(ref string rest)
        {
            string path = Next(ref rest);
            return path == "-" ? string.Empty : path;
        }
    }
}
