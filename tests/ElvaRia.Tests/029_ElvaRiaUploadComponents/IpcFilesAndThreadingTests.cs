using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Threading;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Controller.WindowsService;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Components.DataStore;
using ElvaRia.Upload.Components.DataStore.Models;
using ElvaRia.Upload.Components.IPC;
using ElvaRia.Upload.Components.IPC.ServiceIPC;
using ElvaRia.Upload.Components.Net.Upload.Subtitles;
using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models.HomeApi;
using ElvaRia.Data.Local.Models;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.UploadComponents
{
    /// <summary>
    /// IPC names and state files, local caching, backups, copies, the key-value store, the activation
    /// key file, the service credential file and the threading helpers.
    /// </summary>
    public class IpcAndStateTests
    {
        [Fact]
        public void GetLocalPipePath_names_a_local_pipe()
        {
            Assert.Equal(@"\\.\pipe\conv1", NamedPipeServer.GetLocalPipePath(@"\conv1 "));
            Assert.Matches(@"^\\\\\.\\pipe\\[0-9a-f-]{36}$", NamedPipeServer.GetLocalPipePath("  "));
        }

        [Fact]
        public void Service_states_round_trip_through_their_XML_files()
        {
            using (var dir = new TempDir())
            {
                ProcessErrorStateSerializer.StorageDirPath = dir.Path;
                RecordStateSerializer.StorageDirPath = dir.Path;

                var errors = new ProcessErrorStateSerializer();
                var error = new ProcessError { ID = 12, Object = ProcessError.ErrorObject.Chapter, Identifier = "c-1", Message = "conversion failed" };
                string errorFile = errors.SerializeState(error);
                Assert.Equal(12, ProcessErrorStateSerializer.GetStateID(errorFile));
                var readError = errors.DeserializeState(errorFile);
                Assert.Equal(ProcessError.ErrorObject.Chapter, readError.Object);
                Assert.Equal("c-1", readError.Identifier);
                Assert.Equal("conversion failed", readError.Message);

                var records = new RecordStateSerializer();
                var record = new RecordState { ID = 5, Message = "uploading" };
                Assert.Equal("uploading", records.DeserializeState(records.SerializeState(record)).Message);
            }
        }
    }

    public class LocalFilesTests : IDisposable
    {
        private readonly TempDir dir = new TempDir();
        private readonly byte[] content = Enumerable.Range(0, 200000).Select(i => (byte)(i % 251)).ToArray();

        public LocalFilesTests() { File.WriteAllBytes(dir.File("source.mp4"), content); }

        public void Dispose() { dir.Dispose(); }

        [Fact]
        public void A_backup_is_kept_encrypted_and_restores_to_the_original()
        {
            FileBackupManager.BinaryDataDirPath = dir.Path;
            using (var backups = new FileBackupManager())
            {
                string backup = backups.BackupFile(dir.File("source.mp4"), "42", false);
                Assert.EndsWith("42.mp4.bak", backup);
                Assert.NotEqual(content, File.ReadAllBytes(backup));

                string restored = backups.ResotreFile("42", false);
                Assert.Equal(".mp4", Path.GetExtension(restored));
                Assert.Equal(content, File.ReadAllBytes(restored));
                Assert.Null(backups.ResotreFile("43", false));
            }
        }

        [Fact]
        public void FileCopierAsync_reports_progress_and_finishes()
        {
            var progress = new List<int>();
            bool finished = false;
            var copier = new FileCopierAsync(dir.File("source.mp4"), dir.File("copy.mp4"));
            copier.ProgressChanged += (s, e) => progress.Add(e.ProgressPercentage);
            copier.FileCopyFinished += (s, e) => finished = true;
            copier.ExecuteFileCopy();

            Assert.True(finished);
            Assert.Equal(100, progress.Last());
            Assert.Equal(4, progress.Count);
            Assert.Equal(content, File.ReadAllBytes(dir.File("copy.mp4")));
        }

        [Fact]
        public void The_local_cache_archiver_stores_an_encrypted_copy_under_the_checksum()
        {
            var checksum = Guid.NewGuid();
            var completed = new ManualResetEventSlim();
            OnlineDataArchivingAbortedEventArgs aborted = null;
            using (var services = new ServiceContainer())
            {
                var archiver = LocalCacheDataArchiverFactory.CreateLocalCacheDataArchiver(services, dir.Path, false, false);
                archiver.OnlineDataArchivingCompleted += (s, e) => completed.Set();
                archiver.OnlineDataArchivingAborted += (s, e) => { aborted = e; completed.Set(); };
                archiver.ArchiveData(new OnlineDataArchivePara
                {
                    TargetLocation = DataLocations.MP4_480,
                    Source = new LibraryDataInfo { ID = 3, Checksum = checksum, Size = content.Length, Uri = new Uri(dir.File("source.mp4")) }
                });
                Assert.True(completed.Wait(30000));
                ((IDisposable)archiver).Dispose();
            }
            Assert.Null(aborted);
            string cached = FilePathFinder.GetCachedFilePath(dir.Path, checksum.ToString("N").ToUpper(), DataLocations.MP4_480);
            Assert.True(File.Exists(cached));
            Assert.NotEqual(content, File.ReadAllBytes(cached));
            Assert.True(File.Exists(dir.File("source.mp4")));
        }

        [Fact]
        public void A_job_that_keeps_its_source_keeps_it_where_the_archiver_removes_sources()
        {
            var completed = new ManualResetEventSlim();
            using (var services = new ServiceContainer())
            {
                var archiver = LocalCacheDataArchiverFactory.CreateLocalCacheDataArchiver(services, dir.Path, true, false);
                archiver.OnlineDataArchivingCompleted += (s, e) => completed.Set();
                archiver.OnlineDataArchivingAborted += (s, e) => completed.Set();
                archiver.ArchiveData(new OnlineDataArchivePara
                {
                    TargetLocation = DataLocations.MP4_480,
                    KeepSourceDataAfterCaching = true,
                    Source = new LibraryDataInfo { ID = 4, Checksum = Guid.NewGuid(), Size = content.Length, Uri = new Uri(dir.File("source.mp4")) }
                });
                Assert.True(completed.Wait(30000));
                ((IDisposable)archiver).Dispose();
            }
            Assert.Equal(content, File.ReadAllBytes(dir.File("source.mp4")));
        }

        [Fact]
        public void LiteDbDataStore_keeps_values_by_key_and_refuses_a_second_add()
        {
            using (var store = new LiteDbDataStore(new LiteDbRepositoryFactory(dir.Path, "store.db"), DataStoreContext.Subtitle))
            {
                store.Add("k1", new Entry { Value = "one" });
                Assert.Throws<DuplicateKeyException>(() => store.Add("k1", new Entry { Value = "again" }));
                Assert.True(store.Update("k1", new Entry { Value = "uno" }));
                store.Set("k2", new Entry { Value = "two" });
                Entry found;
                Assert.True(store.TryGetValue("k1", out found));
                Assert.Equal("uno", found.Value);
                Assert.Equal(2, store.GetAll<Entry>().Count());
                store.Delete("k1");
                Assert.False(store.Exists("k1"));
                Assert.Equal("two", store.Get<Entry>("k2").Value);
            }
        }

        public class Entry
        {
            public string Value { get; set; }
        }

        /// <summary>The online home API of the test: keeps what it is sent.</summary>
        private class RecordingHomeApi : IHomeApiClient
        {
            public readonly ConcurrentBag<HomeSubtitle> Received = new ConcurrentBag<HomeSubtitle>();

            public bool UploadSubtitle(HomeSubtitle subtitle, byte[] fileData)
            {
                Received.Add(subtitle);
                return fileData.Length > 0;
            }
        }

        [Fact]
        public void SubtitleUploader_sends_a_subtitle_once_and_remembers_it()
        {
            File.WriteAllText(dir.File("c1.srt"), "1\n00:00:01,000 --> 00:00:02,000\nHello\n");
            var chapter = new CvChapter { Id = 11, Checksum = Guid.NewGuid().ToString("N"), SubtitleAvailable = true, SubtitleFile = new CvSubtitle { Path = dir.File("c1.srt"), Extension = ".srt" } };
            var video = new CvVideo { Id = 1, Title = "V", HomeUrl = "http://online/?p=TRACK1", Chapters = new List<CvChapter> { chapter } };
            var api = new RecordingHomeApi();
            using (var store = new LiteDbDataStore(new LiteDbRepositoryFactory(dir.Path, "subtitles.db"), DataStoreContext.Subtitle))
            using (var uploader = new SubtitleUploader(7, api, store))
            {
                Assert.Single(uploader.GetSubtitlePendingVideos(new[] { video }));
                uploader.Upload(video);
                uploader.Upload(video);

                var sent = Assert.Single(api.Received);
                Assert.Equal("TRACK1", sent.TrackingCode);
                Assert.Equal(7, sent.CrmId);
                Assert.Empty(uploader.GetSubtitlePendingVideos(new[] { video }));
            }
        }

        [Fact]
        public void The_activation_key_needs_the_activation_file_beside_the_database()
        {
            var manager = ActivationDataManagerFactory.CreateSimpleManager(null, dir.File("library.mdb"));
            var e = Assert.Throws<FileNotFoundException>(() => manager.GetActivationKey());
            Assert.Contains("activation.cvlic", e.Message);
        }

        [Fact]
        public void The_service_logon_credential_file_round_trips()
        {
            var services = new WindowsServiceManager("ElvaRia Online");
            string file = services.SerializeCredential(new ServiceStartCredential { UserName = @"LIB\svc", Password = "p'w" });
            try
            {
                var read = services.DeserializeCredential(file);
                Assert.Equal(@"LIB\svc", read.UserName);
                Assert.Equal("p'w", read.Password);
            }
            finally
            {
                File.Delete(file);
            }
        }
    }

    public class ThreadingTests
    {
        /// <summary>A queued processor of the test: fails the first time for data "retry".</summary>
        private class RecordingProcessor : ProcessControllerInThreadPool
        {
            public static readonly ConcurrentQueue<string> Runs = new ConcurrentQueue<string>();

            public RecordingProcessor(IServiceProvider parent) : base(parent) { }

            protected override void BeginProcessTask()
            {
                string data = this.GetService<string>();
                bool failed = Runs.Contains(data);
                Runs.Enqueue(data);
                if (data == "retry" && !failed)
                    throw new InvalidOperationException("first try fails");
            }

            protected override void EndProcessTask() { }
        }

        [Fact]
        public void QueueManager_runs_each_request_and_retries_a_failed_one()
        {
            int done = 0;
            using (var queue = new QueueManager(null) { DefaultProcessorCreator = p => new RecordingProcessor(p) })
            {
                queue.ProcessCompleted += (s, e) => Interlocked.Increment(ref done);
                queue.QueueRequest("a", typeof(string));
                queue.QueueRequest("retry", typeof(string));
                queue.QueueRequest("b", typeof(string));
                SpinWait.SpinUntil(() => Volatile.Read(ref done) == 3, 60000);
            }
            Assert.Equal(3, done);
            Assert.Equal(new[] { "a", "b", "retry", "retry" }, RecordingProcessor.Runs.OrderBy(r => r));
        }

        /// <summary>A worker of the test that runs until it is stopped.</summary>
        private class EndlessWorker : ThreadController
        {
            public readonly ManualResetEventSlim Started = new ManualResetEventSlim();

            protected override void Run(object parameter)
            {
                Started.Set();
                while (true)
                    Thread.Sleep(50);
            }
        }

        [Fact]
        public void ThreadController_Stop_ends_a_running_worker()
        {
            using (var worker = new EndlessWorker())
            {
                worker.Start(null);
                Assert.True(worker.Started.Wait(10000));
                Assert.True(worker.Running);
                worker.Stop();
                Assert.False(worker.Running);
            }
        }
    }
}
