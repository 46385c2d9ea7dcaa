// Start of the download-service stand-in (stands in for the library server's Push-To download service):
//   mono LibraryDownloadService.exe [--port N] [--resources DIR]
//        [--record PRODUCTTYPE REMOTEID TITLE REQUESTER_EMAIL]... [--in-library PRODUCTTYPE REMOTEID CATEGORYPATH]...
// PRODUCTTYPE is 1 (MediaStore), 2 (Exchange) or 3 (Workspace). The calls it receives are written to stdout.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using ElvaRia.Library.DownloadService;

namespace ElvaRia.Stubs.LibraryDownloadService
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 9064;
            var data = new DownloadServiceData();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--resources": data.ResourcesDirectory = Path.GetFullPath(args[++i]); break;
                    case "--record":
                        var requester = new Person { Id = args[i + 4], Email = args[i + 4] };
                        data.Records.Add(new RecordContent
                        {
                            ProductType = int.Parse(args[i + 1]), RemoteId = args[i + 2], ItemCode = args[i + 2], Title = args[i + 3],
                            Requester = requester, RequestTime = DateTime.Now,
                            Transactions = new List<TransactionDetails> { new TransactionDetails { TransactionId = Guid.NewGuid().ToString(), TransactionRequester = requester, TransactionTime = DateTime.Now } },
                        });
                        i += 4;
                        break;
                    case "--in-library":
                        data.Statuses[args[i + 1] + "_" + args[i + 2]] = new RecordStatus { Location = RecordLocation.Library, CategoryPath = args[i + 3], LibraryRecordId = 1 };
                        i += 3;
                        break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            using (var standIn = new DownloadServiceStandIn(data, port))
            {
                Console.WriteLine("download-service stand-in at " + standIn.ServiceUri);
                int seen = 0;
                while (true)
                {
                    Thread.Sleep(200);
                    List<string> calls = standIn.Calls;
                    for (; seen < calls.Count; seen++)
                        Console.WriteLine(calls[seen]);
                }
            }
        }
    }
}
