// Start of the ElvaRia online stand-in:
//   mono ElvaRiaOnline.exe [--port N] [--wcf-port M] [--data data.json] [--files DIR]
// data.json holds an OnlineData object (see OnlineData.cs); the request log goes to stdout.
using System;
using System.IO;
using System.Threading;
using Newtonsoft.Json;

namespace ElvaRia.Stubs.Online
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 0, wcfPort = 0;
            string files = null;
            var data = new OnlineData();
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--wcf-port": wcfPort = int.Parse(args[i + 1]); break;
                    case "--data": data = JsonConvert.DeserializeObject<OnlineData>(File.ReadAllText(args[i + 1])); break;
                    case "--files": files = Path.GetFullPath(args[i + 1]); break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            if (files != null)
                data.FilesDirectory = files;
            using (var online = new OnlineStandIn(data, port == 0 ? OnlineStandIn.FreePort() : port))
            using (var wcf = new LibraryUtilityHost(online, wcfPort == 0 ? OnlineStandIn.FreePort() : wcfPort))
            {
                Console.WriteLine("ElvaRia online stand-in at " + online.BaseUri + " ; library utility service at " + wcf.Address);
                var seen = 0;
                while (true)
                {
                    Thread.Sleep(200);
                    var requests = online.Requests;
                    for (; seen < requests.Count; seen++)
                        Console.WriteLine("{0} {1} -> {2}", requests[seen].Method, requests[seen].Url, requests[seen].Status);
                }
            }
        }
    }
}
