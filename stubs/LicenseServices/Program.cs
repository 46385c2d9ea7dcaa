// Start of the licence-server stand-in:
//   mono LicenseServices.exe [--url http://127.0.0.1:28063/licence/] [--libraries libraries.xml]
//                            [--mirror http://127.0.0.1:28043/licences/]   (the refusing licence-file mirror)
// libraries.xml: <libraries> holding ElvaRia.License ContentLibrary elements as XSerializer writes them,
// e.g. <contentLibrary name="AU-CVDLPrimary" title="..."><ItemCodes><v>CV0001</v></ItemCodes></contentLibrary>.
// Runs until it is stopped (Ctrl+C or kill); the requests are logged to stdout.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using ElvaRia.License;
using ElvaRia.XSerialization;

namespace ElvaRia.Stubs.LicenseServices
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string url = "http://127.0.0.1:28063/licence/";
            string mirrorPrefix = null;
            var libraries = new List<ContentLibrary>();
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--url": url = args[i + 1]; break;
                    case "--mirror": mirrorPrefix = args[i + 1]; break;
                    case "--libraries":
                        var serializer = new XSerializer(typeof(ContentLibrary));
                        libraries.AddRange(XElement.Load(args[i + 1]).Elements().Select(e => (ContentLibrary)serializer.Deserialize(e)));
                        break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            using (var mirror = mirrorPrefix == null ? null : new LicenceFileMirror(mirrorPrefix))
            using (var host = new LicenseServicesHost(url, libraries))
            {
                if (mirror != null)
                    Console.WriteLine("Licence-file mirror stand-in on " + mirror.Prefix + " (refuses every file)");
                Console.WriteLine("Licence services stand-in on " + host.BaseAddress + " (ProductLicenseService, ContentRepositoryService, ExchangeLicenseService)");
                int logged = 0;
                while (true)
                {
                    Thread.Sleep(500);
                    lock (host.StandIn.Requests)
                        for (; logged < host.StandIn.Requests.Count; logged++)
                            Console.WriteLine(host.StandIn.Requests[logged]);
                }
            }
        }
    }
}
