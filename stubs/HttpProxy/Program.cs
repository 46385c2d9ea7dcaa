// Start of the HTTP proxy stand-in (stands in for the customer's HTTP proxy server):
//   mono HttpProxy.exe [--port N] [--user NAME PASSWORD] [--map HOST=127.0.0.1:PORT]...
// Each --map sends requests for HOST (a name that does not resolve here) to that local address. The request lines it
// relays are written to stdout.
using System;
using System.Threading;

namespace HttpProxy
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 3128;
            string user = null, password = null;
            var maps = new System.Collections.Generic.List<string[]>();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--user": user = args[++i]; password = args[++i]; break;
                    case "--map": maps.Add(args[++i].Split(new[] { '=' }, 2)); break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            var proxy = new HttpProxyServer(port) { RequiredUser = user, RequiredPassword = password };
            foreach (string[] map in maps)
                proxy.HostMap[map[0]] = map[1];
            using (proxy.Start())
            {
                Console.WriteLine("HTTP proxy stand-in on " + proxy.Address);
                while (true)
                {
                    string line;
                    while (proxy.Requests.TryDequeue(out line))
                        Console.WriteLine(line);
                    Thread.Sleep(200);
                }
            }
        }
    }
}
