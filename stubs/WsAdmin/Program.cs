// Start of the wsAdmin stand-in (stands in for the ElvaRia Home web service and its blob storage):
//   mono WsAdmin.exe [--port N] [--files DIR] [--user NAME PASSWORD]...
// The calls it receives are written to stdout.
using System;
using System.IO;
using System.Threading;

namespace ElvaRia.Stubs.WsAdmin
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 28029;
            var data = new WsAdminData();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--files": data.FilesDirectory = Path.GetFullPath(args[++i]); break;
                    case "--user": data.Users[args[i + 1]] = args[i + 2]; i += 2; break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            using (var standIn = new WsAdminStandIn(data, port))
            {
                Console.WriteLine("wsAdmin stand-in at " + standIn.ServiceUrl);
                int seen = 0;
                while (true)
                {
                    Thread.Sleep(200);
                    foreach (string call in standIn.CallsFrom(seen))
                    {
                        Console.WriteLine(call);
                        seen++;
                    }
                }
            }
        }
    }
}
