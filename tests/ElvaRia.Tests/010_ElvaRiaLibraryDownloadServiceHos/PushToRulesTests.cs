using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.DownloadService;
using ElvaRia.Library.DownloadService.Host;
using ElvaRia.Stubs.Online;
using ElvaRia.Tests.LibraryApiClient;
using Xunit;

namespace ElvaRia.Tests.LibraryDownloadServiceHost
{
    [Collection(OnlineCollection.Name)]
    public class PushToRulesTests
    {
        /// <summary>
        /// A file server on 127.0.0.1 that announces a large file and sends only its first bytes:
        /// it then holds the connection until disposed, or (truncate) cuts it at once.
        /// </summary>
        private sealed class SlowFileServer : IDisposable
        {
            private readonly HttpListener _listener = new HttpListener();
            private readonly ManualResetEvent _release = new ManualResetEvent(false);

            public string Url { get; private set; }

            public SlowFileServer(bool truncate)
            {
                Url = "http://127.0.0.1:" + OnlineStandIn.FreePort() + "/";
                _listener.Prefixes.Add(Url);
                _listener.Start();
                new Thread(() =>
                {
                    while (_listener.IsListening)
                    {
                        HttpListenerContext ctx;
                        try { ctx = _listener.GetContext(); } catch (Exception) { return; }
                        ThreadPool.QueueUserWorkItem(_ =>
                        {
                            try
                            {
                                ctx.Response.ContentLength64 = 10000000;
                                ctx.Response.OutputStream.Write(new byte[65536], 0, 65536);
                                ctx.Response.OutputStream.Flush();
                                if (!truncate)
                                    _release.WaitOne(60000);
                                ctx.Response.Abort();
                            }
                            catch (Exception) { }
                        });
                    }
                }) { IsBackground = true }.Start();
            }

            public void Dispose()
            {
                _release.Set();
                _listener.Close();
            }
        }

        private static ProcessProgress Progress(RecordContent record)
        {
            return PushToServer.Call(c => c.GetRecordProgress(record));
        }

        [Fact]
        public void QueueHoldsMaxWaitingItemsRunsMaxProcessingItemsAndCancelsWaitingAndRunningDownloads()
        {
            using (var slow = new SlowFileServer(false))
            using (var server = new PushToServer())
            {
                server.Setting("MaxProcessingItems", 1);
                server.Setting("MaxWaitingItems", 2);
                foreach (var id in new[] { "801", "802", "803" })
                    server.Push("HOSTED_COLLECTION", id, "Film " + id, chapterUrl: slow.Url + id + ".mp4");
                server.Start();
                RecordContent[] records = null;
                Assert.True(PushToServer.WaitFor(() => (records = PushToServer.Call(c => c.GetNewRecords())).Length == 3));
                records = records.OrderBy(r => r.RemoteId).ToArray();
                foreach (var record in records)
                    PushToServer.Call(c => { c.DownloadRecord(record); return 0; });

                // Two places: the third is not taken. One download runs, the other waits.
                Assert.Null(Progress(records[2]));
                Assert.True(PushToServer.WaitFor(() => Progress(records[0]).Message == "Downloading chapter (1/1)"));
                Assert.Equal(ProcessStatus.Waiting | ProcessStatus.Step1, Progress(records[1]).Status);

                // A waiting download is dropped without starting; a running one is stopped and its files removed.
                Assert.True(PushToServer.Call(c => c.CancelRecordDownload(records[1])));
                Assert.True(PushToServer.WaitFor(() => Progress(records[1]) == null));
                Assert.True(PushToServer.Call(c => c.CancelRecordDownload(records[0])));
                ProcessProgress progress = null;
                // The task is Aborted before its abort handler removes the files: wait for both.
                string files = Path.Combine(server.DataPath, "Shared", "MediaStore", "801");
                Assert.True(PushToServer.WaitFor(() => ((progress = Progress(records[0])).Status & ProcessStatus.Aborted) != 0
                    && !Directory.Exists(files) && !File.Exists(files + ".xml")));
                Assert.Equal(ProcessStatus.DownloadCancelled | ProcessStatus.Aborted, progress.Status);
            }
        }

        [Fact]
        public void FailedDownloadsLeaveNoPartialFiles()
        {
            using (var truncated = new SlowFileServer(true))
            using (var server = new PushToServer())
            {
                server.Push("HOSTED_COLLECTION", "901", "Lost", chapterUrl: "~/files/missing.mp4");
                server.Start();
                RecordContent record = null;
                Assert.True(PushToServer.WaitFor(() => (record = PushToServer.Call(c => c.GetNewRecords()).SingleOrDefault()) != null));

                PushToServer.Call(c => { c.DownloadRecord(record); return 0; });
                ProcessProgress progress = null;
                Assert.True(PushToServer.WaitFor(() => ((progress = Progress(record)).Status & ProcessStatus.Aborted) != 0
                    && !Directory.Exists(Path.Combine(server.DataPath, "Shared", "MediaStore", "901"))));
                Assert.Equal(ProcessStatus.Error | ProcessStatus.Aborted, progress.Status);

                // A cover image cut short is not kept.
                var resources = (IResourceManager)server.Basic.GetService(typeof(IResourceManager));
                var covers = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElvaRia", "PushTo", "CoverImages");
                var before = Directory.GetFiles(covers).Length;
                Assert.Null(resources.GetResourceStream(new Uri(truncated.Url + "cover.jpg")));
                Assert.Equal(before, Directory.GetFiles(covers).Length);
            }
        }

        [Fact]
        public void ExclusionsAndDeletionsAreReportedOnlineAndTakeRecordsOffTheList()
        {
            using (var server = new PushToServer())
            {
                var excluded = server.Push("EXCHANGE", "611", "Lakes", isMaster: false);
                var deleted = server.Push("HOSTED_COLLECTION", "511", "Caves");
                server.Start();
                RecordContent[] records = null;
                Assert.True(PushToServer.WaitFor(() => (records = PushToServer.Call(c => c.GetNewRecords())).Length == 2));

                // A record of no product reaches no manager.
                var stray = new RecordContent { ProductType = 0, RemoteId = "x", Title = "Stray" };
                Assert.Equal("Stray", PushToServer.Call(c => c.GetRecordDetails(stray)).Title);
                Assert.False(PushToServer.Call(c => c.CancelRecordDownload(stray)));
                Assert.Null(PushToServer.Call(c => c.GetRecordStatus(stray)));

                PushToServer.Call(c => { c.ExcludeRecord(records.Single(r => r.RemoteId == "611")); return 0; });
                Assert.True(File.Exists(Path.Combine(server.DataPath, "Cache", "PushTo", "Exchange", "Excluded", "611.xml")));

                // Deleted while the online service is down: reported by the retry 10 s later, once it is back.
                server.Online.Offline = true;
                Assert.True(PushToServer.Call(c => c.DeleteRecord(records.Single(r => r.RemoteId == "511"))));
                Assert.Equal(new[] { "611" }, PushToServer.Call(c => c.GetNewRecords()).Select(r => r.RemoteId));
                Thread.Sleep(2000);
                server.Online.Offline = false;
                Assert.Equal(0, (int)deleted["Notified"]);
                Assert.True(PushToServer.WaitFor(() => (int)deleted["Notified"] == (int)PushToAction.Delete));

                // The exclusion is reported at the next start, and the record stays off the list.
                server.Stop();
                server.Start();
                Assert.True(PushToServer.WaitFor(() => (int)excluded["Notified"] == (int)PushToAction.DeleteState));
                Assert.Empty(PushToServer.Call(c => c.GetNewRecords()));
            }
        }
    }
}
