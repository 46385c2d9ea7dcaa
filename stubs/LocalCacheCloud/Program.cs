// Start of the LocalCache cloud stand-in:  mono LocalCacheCloud.exe [--port 9090]
// Prints each request it answers ("METHOD /path") until it is stopped.
using System;
using System.Threading;

namespace ElvaRia.Stubs.LocalCacheCloud
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            var port = 9090;
            for (var i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--port")
                    port = int.Parse(args[i + 1]);
                else
                {
                    Console.Error.WriteLine("unknown option " + args[i]);
                    return 2;
                }
            }
            using (var server = new LocalCacheCloudServer(port).Start())
            {
                Console.WriteLine("LocalCache cloud stand-in at " + server.BaseUrl);
                while (true)
                {
                    while (server.Requests.TryDequeue(out var request))
                        Console.WriteLine(request);
                    Thread.Sleep(200);
                }
            }
        }
    }
}
