using System;
using System.IO;
using System.Linq;
using ElvaRia.Data.Local;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.DownloadService;
using ElvaRia.Publisher.LiteDataStore;
using ElvaRia.Workspace.Components;
using ElvaRia.Tests.LibraryApiClient;
using Xunit;

namespace ElvaRia.Tests.LibraryDownloadServiceHost
{
    [Collection(OnlineCollection.Name)]
    public class PushToHostTests
    {
        /// <summary>Waits for the download to end as expected (or aborted) and gives its last status.</summary>
        private static ProcessStatus WaitForEnd(RecordContent record, ProcessStatus expected)
        {
            ProcessStatus status = ProcessStatus.None;
            PushToServer.WaitFor(() => (status = PushToServer.Call(c => c.GetRecordProgress(record)).Status) == expected || (status & ProcessStatus.Aborted) != 0);
            return status;
        }

        private static RecordContent[] WaitForRecords(int count)
        {
            RecordContent[] records = null;
            Assert.True(PushToServer.WaitFor(() => (records = PushToServer.Call(c => c.GetNewRecords())).Length == count));
            return records;
        }

        [Fact]
        public void HostedCollectionPushIsListedDownloadedPackagedAndAcknowledgedOverTheService()
        {
            using (var server = new PushToServer())
            {
                var push = server.Push("HOSTED_COLLECTION", "501", "Volcanoes");
                server.Start("AUS");
                var record = WaitForRecords(1).Single();
                Assert.Equal("Volcanoes", record.Title);
                Assert.Equal((int)ProductTypes.MediaStore, record.ProductType);
                Assert.Equal("teacher@school.example", record.Requester.Email);
                Assert.Equal(new Uri("https://online.au-region.example/Share/Play?p=TC501"), record.OnlineVideoUri);
                // The cover image, cached by the host, streamed to the client.
                using (var cover = PushToServer.Call(c => { var copy = new MemoryStream(); c.GetRemoteResource(record.CoverImageUri).CopyTo(copy); return copy; }))
                    Assert.Equal(new byte[] { 0xFF, 0xD8, 0xFF, 0xD9 }, cover.ToArray());

                PushToServer.Call(c => { c.DownloadRecord(record); return 0; });
                Assert.Equal(ProcessStatus.WorkComplete, WaitForEnd(record, ProcessStatus.WorkComplete));

                // The package on the MediaStore share: chapter, subtitle, resource and cover, the AUS
                // rating 58 as 3 and audiences 64..66 as levels 2 to 4.
                var clk = server.SharedXml("MediaStore", "501");
                Assert.Equal("3", (string)clk.Attribute("rating"));
                Assert.Equal(new[] { 2, 4 }, global::ElvaRia.Resources.GetAudienceRange((int)clk.Attribute("audience")).Select(level => level.ID));
                Assert.Equal(4, Directory.GetFiles(Path.Combine(server.DataPath, "Shared", "MediaStore", "501")).Length);
                Assert.Equal("Science", new ValbeNix(Path.Combine(server.DataPath, "Shared", "MediaStore")).GetSubjectById(9).SubjectName);
                Assert.Equal(RecordLocation.WorkingFolder, PushToServer.Call(c => c.GetRecordStatus(record)).Location);

                // Acknowledged online (Import) and off the list.
                Assert.True(PushToServer.WaitFor(() => (int?)push["Notified"] == (int)PushToAction.Import));
                Assert.Empty(PushToServer.Call(c => c.GetNewRecords()));
                Assert.Contains("Hosted Collection Push-To service is initialized successfully.", File.ReadAllText(Directory.GetFiles(
                    Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "ElvaRia Download Service Host")).Single()));
            }
        }

        [Fact]
        public void TwoMediaStorePushesDownloadedTogetherOnAFreshHostBothComplete()
        {
            using (var server = new PushToServer())
            {
                server.Push("HOSTED_COLLECTION", "511", "Glaciers");
                server.Push("HOSTED_COLLECTION", "512", "Deltas");
                // The audience levels 040 keeps for the process, empty as on a freshly started host.
                ((System.Collections.IDictionary)typeof(global::ElvaRia.Resources).GetField("audienceLevelList",
                    System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null)).Clear();
                server.Start("AUS");
                var records = WaitForRecords(2);

                System.Threading.Tasks.Parallel.ForEach(records, record => PushToServer.Call(c => { c.DownloadRecord(record); return 0; }));
                Assert.All(records, record => Assert.Equal(ProcessStatus.WorkComplete, WaitForEnd(record, ProcessStatus.WorkComplete)));
            }
        }
        [Fact]
        public void ExchangePushIsDownloadedToTheExchangeShareAndReportedDownloaded()
        {
            using (var server = new PushToServer())
            {
                var push = server.Push("EXCHANGE", "601", "Rivers", region: "GBR", rating: 182, audiences: "187,189");
                server.Start("GBR");
                var record = WaitForRecords(1).Single();
                Assert.Equal((int)ProductTypes.Exchange, record.ProductType);
                Assert.Equal(new Uri("https://online.gb-region.example/Share/Play?p=TC601"), record.OnlineVideoUri);

                PushToServer.Call(c => { c.DownloadRecord(record); return 0; });
                Assert.Equal(ProcessStatus.QueueItemInstalled, WaitForEnd(record, ProcessStatus.QueueItemInstalled));

                // The master package on the Exchange share: the UK rating 182 as 4, audiences 187..189 as levels 2 to 4.
                var clk = server.SharedXml("Exchange", "601");
                Assert.Equal("4", (string)clk.Attribute("rating"));
                Assert.Equal(new[] { 2, 4 }, global::ElvaRia.Resources.GetAudienceRange((int)clk.Attribute("audience")).Select(level => level.ID));
                Assert.True(File.Exists(Path.Combine(server.DataPath, "Shared", "Exchange", "601", "CK601.mp4")));
                Assert.Equal(RecordLocation.WorkingFolder, PushToServer.Call(c => c.GetRecordStatus(record)).Location);
                Assert.True(PushToServer.WaitFor(() => (int?)push["Notified"] == (int)PushToAction.DownloadSucceed));
            }
        }

        [Fact]
        public void WorkspacePushIsDownloadedAndFoundInTheLibraryOnceImported()
        {
            using (var server = new PushToServer())
            {
                var push = server.Push("WORKSPACE", "701", "Deserts");
                server.Start("XYZ");
                var record = WaitForRecords(1).Single();
                Assert.Equal((int)ProductTypes.Workspace, record.ProductType);
                // No online site for the country XYZ.
                Assert.Null(record.OnlineVideoUri);

                PushToServer.Call(c => { c.DownloadRecord(record); return 0; });
                Assert.Equal(ProcessStatus.QueueItemInstalled, WaitForEnd(record, ProcessStatus.QueueItemInstalled));
                Assert.True(File.Exists(Path.Combine(server.DataPath, "Shared", "Workspace", "701", "CK701.mp4")));
                Assert.Equal("Deserts", (string)server.SharedXml("Workspace", "701").Attribute("title"));
                Assert.True(PushToServer.WaitFor(() => (int?)push["Notified"] == (int)PushToAction.Id));

                // Imported into the library as record 42 of Geography->Deserts (the library tables in memory).
                var library = (DirectLibraryDataSource)server.Basic.GetService(typeof(DirectLibraryDataSource));
                foreach (var category in new[] { new { Id = 5, Parent = 0, Title = "Geography" }, new { Id = 6, Parent = 5, Title = "Deserts" } })
                {
                    var row = library.RawData.CV_Categories.NewCV_CategoriesRow();
                    row.ID = category.Id;
                    row.ParentID = category.Parent;
                    row.CategoryTitle = category.Title;
                    library.RawData.CV_Categories.AddCV_CategoriesRow(row);
                }
                var video = library.RawData.CV_Videos.NewCV_VideosRow();
                video.ID = 42;
                video.CategoryID = 6;
                library.RawData.CV_Videos.AddCV_VideosRow(video);
                var assets = WorkspaceContentManagerFactory.CreateLocalManager(null, server.DataPath);
                var asset = assets.GetAssetInfo("701");
                asset.InstalledAssets.Add(new WorkspaceInstalledAsset { Id = 42, CreationTime = DateTime.Now, Asset = asset });
                assets.SaveAssetInfo(asset);
                PushToServer.Call(c => { c.UpdateRecord("701", ProductTypes.Workspace); return 0; });

                var status = PushToServer.Call(c => c.GetRecordStatus(record));
                Assert.Equal(RecordLocation.WorkingFolder | RecordLocation.Library, status.Location);
                Assert.Equal("Geography->Deserts", status.CategoryPath);
                Assert.Equal(42, status.LibraryRecordId);
            }
        }
    }
}
