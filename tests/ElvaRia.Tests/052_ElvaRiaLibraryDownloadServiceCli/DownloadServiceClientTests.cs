using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.ServiceModel;
using ElvaRia.Library.DownloadService;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Upload.Components;
using Xunit;

namespace ElvaRia.Tests.LibraryDownloadServiceClient
{
    [Collection("ElvaRiaLibraryRegistry")]
    public class DownloadServiceClientTests
    {
        [Fact]
        public void RecordManagerFindsTheServerAndWorksItsRecords()
        {
            using (var service = new DownloadService(DownloadService.Record(1, "A1", "Lines"), DownloadService.Record(1, "A2", "Circles")))
            using (ServiceContainer services = ClientServiceProvider.CreateServices(null))
            {
                service.StandIn.Data.Statuses["1_A2"] = new RecordStatus { Location = RecordLocation.Library, CategoryPath = "Maths" };
                var records = services.GetService<IRecordManager>();

                RecordContent[] offered = records.GetNewRecords().ToArray();
                Assert.Equal(new[] { "1_A1", "1_A2" }, offered.Select(r => r.GetKey()));
                Assert.Equal("Lines", records.GetRecordDetails(new RecordContent { ProductType = 1, RemoteId = "A1" }).Title);
                RecordStatus status = records.GetRecordStatus(offered[1]);
                Assert.Equal(RecordLocation.Library, status.Location);
                Assert.Equal("Maths", status.CategoryPath);

                offered[0].Status = "Content is excluded by user";
                Assert.True(records.DeleteRecord(offered[0]));
                Assert.False(records.DeleteRecord(offered[0]));
                records.AcknowledgeDownloadStatus(offered[1]);
                records.UpdateRecord("A3", ProductTypes.Workspace);
                Assert.Empty(records.GetNewRecords());
                Assert.Equal(new[] { "Delete 1_A1 Content is excluded by user", "Import 1_A2", "Update 3_A3" }, service.StandIn.Notifications);
                Assert.True(records.UpdateNotificationQueue());
                Assert.False(records.UpdateNotificationQueue());
            }
        }

        [Fact]
        public void DownloadManagerQueuesReportsProgressCancelsAndFetchesResources()
        {
            string dir = Path.Combine(Path.GetTempPath(), "dls_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.WriteAllBytes(Path.Combine(dir, "cover.jpg"), new byte[] { 1, 2, 3 });
            try
            {
                RecordContent record = DownloadService.Record(2, "77", "Talk");
                using (var service = new DownloadService(record))
                using (ServiceContainer services = ClientServiceProvider.CreateServices(null))
                {
                    service.StandIn.Data.ResourcesDirectory = dir;
                    service.StandIn.Data.ProgressStep = 40;
                    var downloads = services.GetService<IDownloadManager>();

                    Assert.False(downloads.CancelItem(record));
                    downloads.QueueItem(record);
                    ProcessProgress progress = downloads.GetItemProgress(record);
                    Assert.Equal(40, progress.Progress);
                    Assert.Equal(ProcessStatus.Running | ProcessStatus.Downloading, progress.Status);
                    Assert.True(downloads.CancelItem(record));
                    Assert.False(downloads.CancelItem(record));
                    Assert.Equal(ProcessStatus.DownloadCancelled, downloads.GetItemProgress(record).Status);

                    using (Stream cover = downloads.GetRemoteResource(new Uri("http://online.example/covers/cover.jpg")))
                    {
                        var copy = new MemoryStream();
                        cover.CopyTo(copy);
                        Assert.Equal(new byte[] { 1, 2, 3 }, copy.ToArray());
                    }
                    // A missing resource is logged and gives null; a record the service lacks is not queued.
                    Assert.Null(downloads.GetRemoteResource(new Uri("http://online.example/covers/none.jpg")));
                    downloads.QueueItem(DownloadService.Record(2, "78", "Other"));
                    Assert.Null(downloads.GetItemProgress(DownloadService.Record(2, "78", "Other")));
                }
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void PollerListsValidRecordsFollowsTheirDownloadAndReportsCompletion()
        {
            var completed = new List<RecordContent>();
            EventHandler onCompleted = (s, e) => { lock (completed) completed.Add(((ContentCompleteEventArgs)e).RecordDetails); };
            RecordItemCollectionModelController.ContentDownloadCompleted += onCompleted;
            try
            {
                using (var service = new DownloadService(
                    DownloadService.Record(1, "A1", "Lines", "Algebra"), DownloadService.Record(2, "0", "Bad id"),
                    DownloadService.Record(2, "15", "Talk"), DownloadService.Record(0, "X", "Unknown type")))
                using (ServiceContainer services = ClientServiceProvider.CreateServices(null))
                {
                    RecordItemCollectionModelController.SetServiceHealthStatus(0);
                    RecordItemCollectionSet set = services.GetService<RecordItemCollectionSetModelController>().GetModel();
                    RecordItemCollection collection = set.ItemCollections.Single();
                    Assert.Equal(RecordItemCollectionTypes.GroupedNewRecordCollection, collection.ItemType);

                    Assert.True(DownloadService.WaitFor(() => set.ItemAvailable), "listed");
                    Assert.True(DownloadService.WaitFor(() => service.StandIn.Calls.Count(c => c == "GetNewRecords ") >= 2), "polled");
                    RecordItem[] items;
                    lock (services.GetService<RecordItemCollectionModelController>().GetAccessLock())
                        items = collection.Items.ToArray();
                    Assert.Equal(new[] { "[Algebra] Lines", "Talk" }, items.Select(i => i.Title));
                    Assert.Equal("Curriculum Library Updates", items[0].ProductName);
                    Assert.Equal("ElvaRia Exchange", items[1].ProductName);
                    Assert.Equal("teacher@school.example", items[0].Requester.DisplayName);

                    // The download job as 012's Download command runs it: queue, then monitor progress.
                    RecordContent talk = items[1].RecordContent;
                    services.GetService<IDownloadManager>().QueueItem(talk);
                    services.GetService<IRecordProgressManager>().BeginMonitorProgress(talk);
                    Assert.True(services.GetService<IRecordProgressManager>().IsProgressMonitored(talk));

                    Assert.True(DownloadService.WaitFor(() => { lock (completed) return completed.Count == 1; }), string.Join(", ", service.StandIn.Calls.Where(c => c != "GetNewRecords ")));
                    Assert.Equal("15", completed[0].RemoteId);
                    Assert.Equal(ProcessStatus.WorkComplete, items[1].RecordProcessProgress.Status);
                    Assert.Equal(100, items[1].RecordProcessProgress.Progress);
                    Assert.False(services.GetService<IRecordProgressManager>().IsProgressMonitored(talk));
                    Assert.Equal(new[] { "[Algebra] Lines" }, collection.Items.Select(i => i.Title));
                    Assert.Equal(RecordLocation.WorkingFolder, service.StandIn.Data.Statuses["2_15"].Location);
                }
            }
            finally
            {
                RecordItemCollectionModelController.ContentDownloadCompleted -= onCompleted;
            }
        }

        [Fact]
        public void DownloadingRecordsThatNobodyMonitorsRaiseStatusChanged()
        {
            var changed = new List<RecordStatusChangedEventArgs>();
            EventHandler onChanged = (s, e) => { lock (changed) changed.Add((RecordStatusChangedEventArgs)e); };
            RecordItemCollectionModelController.RecordItemStatusChanged += onChanged;
            try
            {
                RecordContent record = DownloadService.Record(3, "W1", "Upload");
                using (var service = new DownloadService(record))
                using (ServiceContainer services = ClientServiceProvider.CreateServices(null))
                {
                    service.StandIn.DownloadRecord(record);
                    RecordItemCollectionModelController.SetServiceHealthStatus(0);
                    services.GetService<RecordItemCollectionModelController>().GetModel();

                    Assert.True(DownloadService.WaitFor(() => { lock (changed) return changed.Count > 0; }));
                    Assert.Equal("3_W1", changed[0].RecordDetails.GetKey());
                    Assert.True(changed[0].ShowDownloadProgress);
                }
            }
            finally
            {
                RecordItemCollectionModelController.RecordItemStatusChanged -= onChanged;
            }
        }

        [Fact]
        public void HealthStatusesRaiseOneErrorEachAndTheFirstGoodPollRestores()
        {
            var errors = new List<CommunicationEventArgs>();
            int restored = 0;
            CommunicationEventHandler onError = (s, e) => { lock (errors) errors.Add(e); };
            EventHandler onRestored = (s, e) => restored++;
            RecordItemCollectionModelController.CommunicationErrorOccurred += onError;
            RecordItemCollectionModelController.CommunicationRestored += onRestored;
            try
            {
                using (var service = new DownloadService(DownloadService.Record(1, "A1", "Lines")))
                using (ServiceContainer services = ClientServiceProvider.CreateServices(null))
                {
                    RecordItemCollectionModelController.SetServiceHealthStatus(-4);
                    RecordItemCollection collection = services.GetService<RecordItemCollectionModelController>().GetModel();
                    System.Threading.Thread.Sleep(1200);
                    Assert.Empty(service.StandIn.Calls);

                    RecordItemCollectionModelController.SetServiceHealthStatus(-2);
                    Assert.True(DownloadService.WaitFor(() => { lock (errors) return errors.Count == 1; }));
                    RecordItemCollectionModelController.SetServiceHealthStatus(1 | 8);
                    Assert.True(DownloadService.WaitFor(() => { lock (errors) return errors.Count == 2; }));
                    RecordItemCollectionModelController.SetServiceHealthStatus(8 | 32);
                    Assert.True(DownloadService.WaitFor(() => { lock (errors) return errors.Count == 3; }));
                    RecordItemCollectionModelController.SetServiceHealthStatus(128);
                    Assert.True(DownloadService.WaitFor(() => { lock (errors) return errors.Count == 4; }));
                    System.Threading.Thread.Sleep(1200);
                    Assert.Equal(4, errors.Count);
                    Assert.Equal(0, restored);
                    Assert.Empty(service.StandIn.Calls);

                    RecordItemCollectionModelController.SetServiceHealthStatus(0);
                    Assert.True(DownloadService.WaitFor(() => collection.Items.Count == 1));
                    Assert.Equal(1, restored);

                    Assert.Equal(new[] { -2, 9, 40, 128 }, errors.Select(e => e.ErrorCode));
                    Assert.Contains("port 9053", errors[0].Message);
                    Assert.Contains("access the data path", errors[1].Message);
                    Assert.StartsWith("An Internet connectivity error", errors[2].Message);
                    Assert.Equal("Unspecified Error!", errors[3].Message);
                }
            }
            finally
            {
                RecordItemCollectionModelController.CommunicationErrorOccurred -= onError;
                RecordItemCollectionModelController.CommunicationRestored -= onRestored;
            }
        }

        [Fact]
        public void AnUnreachableServiceRaisesMinus3()
        {
            var errors = new List<CommunicationEventArgs>();
            CommunicationEventHandler onError = (s, e) => { lock (errors) errors.Add(e); };
            RecordItemCollectionModelController.CommunicationErrorOccurred += onError;
            try
            {
                using (var service = new DownloadService(DownloadService.Record(1, "A1", "Lines")))
                using (ServiceContainer services = ClientServiceProvider.CreateServices(null))
                {
                    service.StandIn.Stop();
                    RecordItemCollectionModelController.SetServiceHealthStatus(0);
                    services.GetService<RecordItemCollectionModelController>().GetModel();

                    Assert.True(DownloadService.WaitFor(() => { lock (errors) return errors.Count > 0; }));
                    Assert.Equal(-3, errors[0].ErrorCode);
                    Assert.Contains("port 9064", errors[0].Message);
                    Assert.Throws<EndpointNotFoundException>(() => services.GetService<IDownloadManager>().QueueItem(DownloadService.Record(1, "A1", "Lines")));
                }
            }
            finally
            {
                RecordItemCollectionModelController.CommunicationErrorOccurred -= onError;
            }
        }

        [Fact]
        public void TheSetHasItemsWhileAnyOfItsCollectionsHasOne()
        {
            var set = new RecordItemCollectionSet();
            var first = new RecordItemCollection();
            var second = new RecordItemCollection();
            set.ItemCollections.Add(first);
            set.ItemCollections.Add(second);
            Assert.False(set.ItemAvailable);

            var item = new RecordItem();
            second.Items.Add(item);
            Assert.True(set.ItemAvailable);
            set.ItemCollections.Remove(second);
            Assert.False(set.ItemAvailable);
            second.Items.Clear();
            first.Items.Add(item);
            Assert.True(set.ItemAvailable);
        }
    }
}
