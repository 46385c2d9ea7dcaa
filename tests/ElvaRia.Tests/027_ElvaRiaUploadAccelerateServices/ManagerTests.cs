using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Data;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using ElvaRia.Tests.UploadAccelerate;
using ElvaRia.Tests.UploadAccelerateClients;
using ElvaRia.Tests.UploadAccelerateUiLogic;
using ElvaRia.Tests.UploadComponents;
using ElvaRia.Upload.Accelerate;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services;
using ElvaRia.Upload.Accelerate.Services.Controllers;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Net;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.UploadAccelerateServices
{
    public class ManagerTests : IDisposable
    {
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly TempDir dir = new TempDir();

        public void Dispose()
        {
            services.Dispose();
            dir.Dispose();
        }

        [Fact]
        public void Catalogue_rows_give_bytes_and_lower_case_extensions()
        {
            var table = new DataTable();
            foreach (var column in new[] { "RecordId", "Title", "ChapterId", "Number", "ChapterTitle", "FileSize", "Extension", "Checksum" })
                table.Columns.Add(column, column == "Title" || column == "ChapterTitle" || column == "Extension" || column == "Checksum" ? typeof(string) : typeof(int));
            var checksum = Guid.NewGuid();
            table.Rows.Add(3, "Cells", 31, 1, "One", 2048, ".MP4", checksum.ToString());
            table.Rows.Add(3, "Cells", 32, 2, "Two", 1, null, null);

            var chapters = new Dictionary<int, LibraryVideoChapterInfo>();
            LocalLibraryInfoManager.ReadChapters(table.CreateDataReader(), chapters);

            Assert.Equal(2048L * 1024, chapters[31].Size);
            Assert.Equal(".mp4", chapters[31].Extension);
            Assert.Equal(checksum, chapters[31].Checksum);
            Assert.Equal(3, chapters[32].Record.Id);
            Assert.Null(chapters[32].Checksum);
        }

        [Fact]
        public void A_record_is_completed_when_every_chapter_is_synced_and_archived_at_its_highest_resolution()
        {
            services.AddService(typeof(ILibraryInfoManager), new Catalogue().Add(1, 10, 11).Add(2, 20));
            ISyncReportManager reports = SyncReportManagerFactory.CreateLocalSyncReportManager(services);
            Action<SyncReportTypes, FileResolutions, int[]> save = (type, resolution, chapters) =>
            {
                foreach (int chapter in chapters)
                    reports.SaveReport(new SyncReport { ChapterId = chapter, ReportType = type, Resolution = resolution });
            };

            save(SyncReportTypes.UploadSuccessfully, FileResolutions.MP4_720, new[] { 10, 11 });
            save(SyncReportTypes.ConvertSuccessfully, FileResolutions.MP4_720, new[] { 10 });
            Assert.Equal(0, reports.GetNumberOfCompletedRecords()); // chapter 11 is not archived
            save(SyncReportTypes.ArchiveSuccess, FileResolutions.MP4_720, new[] { 11 });
            Assert.Equal(new List<int> { 1 }, reports.GetCompletedRecords());

            // A higher resolution synced but not archived takes the record back out.
            save(SyncReportTypes.VsmUploadSuccess, FileResolutions.MP4_1080, new[] { 10, 11 });
            Assert.Equal(0, reports.GetNumberOfCompletedRecords());
            save(SyncReportTypes.Archived, FileResolutions.MP4_1080, new[] { 10, 11 });
            Assert.Equal(1, reports.GetNumberOfCompletedRecords());

            Assert.Equal(8, reports.GetReports(1).Count);
            Assert.Empty(reports.GetReports(2));
        }

        [Fact]
        public void The_local_cache_keeps_one_encrypted_copy_per_checksum_at_the_best_quality()
        {
            services.AddService(typeof(CvCrypto), new CvCrypto());
            ICacheDataManager cache = CacheDataManagerFactory.CreateLocalCacheDataManager(services, dir.Path);
            var checksum = Guid.NewGuid();
            // Files of 64 KB and more have their first block encrypted.
            byte[] low = Enumerable.Range(0, 70000).Select(i => (byte)i).ToArray(), high = Enumerable.Range(0, 80000).Select(i => (byte)(i / 3)).ToArray();

            cache.SaveCacheData(new MemoryStream(low), low.Length, checksum, DataLocations.Local);
            string stored = Directory.GetFiles(dir.File("Cache/Home/Media")).Single();
            Assert.NotEqual(low, File.ReadAllBytes(stored));
            using (var read = cache.GetCacheData(checksum, DataLocations.Local))
                Assert.Equal(low, ReadAll(read));

            // A better copy replaces the local one.
            cache.SaveCacheData(new MemoryStream(high), high.Length, checksum, DataLocations.High);
            Assert.Null(cache.GetCacheData(checksum, DataLocations.Local));
            using (var read = cache.GetCacheData(checksum, DataLocations.High))
                Assert.Equal(high, ReadAll(read));
        }

        private static byte[] ReadAll(Stream stream)
        {
            var copy = new MemoryStream();
            stream.CopyTo(copy);
            return copy.ToArray();
        }

        [Fact]
        public void Files_added_after_a_finished_search_are_handed_out_at_the_next_reindex()
        {
            var files = new HostFiles();
            Func<int, RepositoryFileInfo> file = id => new RepositoryFileInfo { Id = id, Checksum = Guid.NewGuid(), FilePath = "/library/Files/" + id + ".mp4", Location = DataLocations.MP4_720, LocalCacheLocation = DataLocations.MP4_720 };
            files.Files.Add(file(1));
            services.AddService(typeof(IFileSearcher), files);
            services.AddService(typeof(ISpaceManager), new Room());
            using (var manager = new LibraryFileSearchManager(services) { ReIndexInterval = TimeSpan.Zero })
            {
                IOnlineFileSearcher searcher = manager;
                // An empty queue gives null and starts a pass in the background: ask again a little later.
                Func<int, bool> handsOut = id => SpinWait.SpinUntil(() => searcher.GetNextFile()?.Id == id, 5000);
                Assert.True(handsOut(1));
                Assert.True(SpinWait.SpinUntil(searcher.IsSearchCompleted, 5000));
                Thread.Sleep(300);  // the passes asked for before the search completed end too

                files.Files.Add(file(2));
                Assert.True(handsOut(2));
            }
        }

        [Fact]
        public void Simple_settings_follow_the_shared_setting_with_their_defaults()
        {
            var setting = new SimpleSetting { IsSimpleSettingsEnabled = null, IsVideoUploadEnabled = null };
            services.AddService(typeof(SimpleSetting), setting);
            ISimpleSettingManager manager = SimpleSettingManagerFactory.CreateLocalSimpleSettingManager(services);
            Assert.False(manager.IsSimpleSettingEnabled());
            Assert.True(manager.IsVideoUploadEnabled());

            setting.IsSimpleSettingsEnabled = true;
            setting.IsVideoUploadEnabled = false;
            Assert.True(manager.IsSimpleSettingEnabled());
            Assert.False(manager.IsVideoUploadEnabled());
        }
    }

    /// <summary>
    /// The "Package" provider: .clk packages in a folder, their chapters handed out unless already online.
    /// </summary>
    [Collection(WsAdminCollection.Name)]
    public class PackageSearcherTests : IDisposable
    {
        private readonly WsAdminFixture fx;
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly TempDir dir = new TempDir();
        private readonly string workingDir = Environment.CurrentDirectory;

        public PackageSearcherTests(WsAdminFixture fx)
        {
            this.fx = fx;
            // The searcher keeps its lists in <current folder>\Data.
            Environment.CurrentDirectory = dir.Path;
            services.AddService(typeof(CvCalculator), new CvCalculator());
            services.AddService(typeof(CvHomeUser), new CvHomeUser { UserName = WsAdminFixture.User, Password = WsAdminFixture.Password });
            services.AddService(typeof(CvHomeAdmin), new CvHomeAdmin());
            services.AddService(typeof(FileSyncManager), new FileSyncManager(services) { BinaryDirPath = dir.Path });
            services.AddService(typeof(RecordResolutionResolver), new RecordResolutionResolver(services));
            services.AddService(typeof(ILogWriter), new Log());
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = workingDir;
            services.Dispose();
            dir.Dispose();
        }

        /// <summary>A package in ClkFormat's layout with two chapters; returns their checksums.</summary>
        private static Guid[] WritePackage(string path, byte[] one, byte[] two)
        {
            string[] md5s;
            using (var md5 = MD5.Create())
                md5s = new[] { one, two }.Select(d => BitConverter.ToString(md5.ComputeHash(d)).Replace("-", "")).ToArray();
            string header = "<ClkPackage Title=\"Cells\" Package_Type=\"1\">"
                + "<Chapter Number=\"1\" Title=\"One\" Extension=\".mp4\" Location=\"{A}\" Size=\"" + one.Length + "\" Checksum=\"" + md5s[0] + "\" />"
                + "<Chapter Number=\"2\" Title=\"Two\" Extension=\".mp4\" Location=\"{B}\" Size=\"" + two.Length + "\" Checksum=\"" + md5s[1] + "\" /></ClkPackage>";
            int length = Encoding.UTF8.GetByteCount(header.Replace("{A}", "0000000000").Replace("{B}", "0000000000"));
            header = header.Replace("{A}", (8 + length).ToString("D10")).Replace("{B}", (8 + length + one.Length).ToString("D10"));
            using (var writer = new BinaryWriter(File.Create(path)))
            {
                writer.Write(Encoding.ASCII.GetBytes(ClkFormat.Signature));
                writer.Write(length);
                writer.Write(Encoding.UTF8.GetBytes(header));
                writer.Write(one);
                writer.Write(two);
            }
            return md5s.Select(m => new Guid(m)).ToArray();
        }

        [Fact]
        public void Package_chapters_not_yet_online_are_found_with_their_data()
        {
            Directory.CreateDirectory(dir.File("packages"));
            byte[] one = Encoding.ASCII.GetBytes("chapter one data"), two = Encoding.ASCII.GetBytes("chapter two");
            Guid[] checksums = WritePackage(dir.File("packages/cells.clk"), one, two);
            fx.StandIn.Blobs["240/" + checksums[1].ToString("N").ToUpper()] = two; // chapter 2 is online

            IFileSearcher searcher = FileSearcherFactory.CreateLocalPackageFileSearcher(services, dir.File("packages"), new List<DataLocations> { DataLocations.MP4_240 }, false);
            var progress = new FileSearchProgress();
            var found = searcher.GetFiles(new FileSearchPara { ProgressInfo = progress }).ToList();

            var file = Assert.Single(found);
            Assert.Equal(checksums[0], file.Checksum);
            Assert.Equal(DataLocations.MP4_240, file.Location);
            Assert.Equal(RepositoryTypes.cvLocalPackageFile, file.RepositoryType);
            using (var data = file.StreamCreator())
                Assert.Equal(one, new BinaryReader(data).ReadBytes(100));
            using (var data = searcher.GetDataStream(checksums[1]))
                Assert.Equal(two, new BinaryReader(data).ReadBytes(100));
            Assert.Equal(FileSearchStates.Completed, progress.SearchState);
        }
    }
}
