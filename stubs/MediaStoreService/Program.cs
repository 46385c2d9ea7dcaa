// Start of the MediaStore store services stand-in (stands in for the MediaStore SOAP server):
//   mono MediaStoreService.exe [--port N] [--fault]
// The calls it receives are written to stdout.
using System;
using System.Threading;

namespace ElvaRia.Stubs.MediaStoreService
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 28024;
            bool fault = false;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--fault": fault = true; break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            using (var standIn = new MediaStoreServiceStandIn(port) { Fault = fault })
            {
                Console.WriteLine("MediaStore service stand-in at " + standIn.ServiceUrl);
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
