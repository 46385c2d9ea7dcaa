// Start of the Media Store API stand-in:
//   mono MediaStoreApi.exe [--prefix http://127.0.0.1:8734/] [--catalogue catalogue.txt]
// catalogue.txt: one library a line, "AU-MediaStore=MS0001,MS0002". Runs until it is stopped.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace ElvaRia.Stubs.MediaStoreApi
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string prefix = "http://127.0.0.1:8734/";
            var catalogue = new Dictionary<string, string[]>();
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--prefix": prefix = args[i + 1]; break;
                    case "--catalogue":
                        foreach (string line in File.ReadAllLines(args[i + 1]).Where(l => l.Contains("=")))
                        {
                            string[] parts = line.Split(new[] { '=' }, 2);
                            catalogue[parts[0].Trim()] = parts[1].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(c => c.Trim()).ToArray();
                        }
                        break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            using (var server = new MediaStoreApiServer(prefix, catalogue))
            {
                Console.WriteLine("Media Store API stand-in on " + server.Prefix);
                int logged = 0;
                while (true)
                {
                    Thread.Sleep(500);
                    lock (server.Requests)
                        for (; logged < server.Requests.Count; logged++)
                            Console.WriteLine(server.Requests[logged]);
                }
            }
        }
    }
}
