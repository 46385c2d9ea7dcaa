// Start of the ElvaRia library-server stand-in:
//   mono LibraryServer.exe [--port N (default 9053)] [--wcf-port M] [--data data.xml]
// data.xml holds a LibraryServerData object (XmlSerializer form); the command requests go to stdout.
using System;
using System.IO;
using System.Threading;
using System.Xml.Serialization;

namespace ElvaRia.Stubs.LibraryServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 9053, wcfPort = 0;
            var data = new LibraryServerData();
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--wcf-port": wcfPort = int.Parse(args[i + 1]); break;
                    case "--data":
                        using (var stream = File.OpenRead(args[i + 1]))
                            data = (LibraryServerData)new XmlSerializer(typeof(LibraryServerData)).Deserialize(stream);
                        break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            using (var server = new LibraryServerStandIn(data, port, wcfPort))
            {
                Console.WriteLine("ElvaRia library-server stand-in: commands on 127.0.0.1:" + server.Port + " ; service at " + server.ServiceUri);
                var seen = 0;
                while (true)
                {
                    Thread.Sleep(200);
                    for (; seen < server.Requests.Count; seen++)
                        Console.WriteLine(server.Requests[seen]);
                }
            }
        }
    }
}
