using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Threading;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Net;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.UploadComponents
{
    /// <summary>
    /// The sync bookkeeping in XML files under a temporary binary folder, with the wsAdmin stand-in.
    /// </summary>
    [Collection(WsAdminCollection.Name)]
    public class SyncBookkeepingTests : IDisposable
    {
        private readonly WsAdminFixture fx;
        private readonly TempDir dir = new TempDir();
        private readonly ServiceContainer services = new ServiceContainer();
        private readonly CvHomeUser user = new CvHomeUser { UserName = WsAdminFixture.User, Password = WsAdminFixture.Password };

        public SyncBookkeepingTests(WsAdminFixture fx)
        {
            this.fx = fx;
            services.AddService(typeof(CvCalculator), new CvCalculator());
            services.AddService(typeof(CvHomeUser), user);
            services.AddService(typeof(CvHomeAdmin), new CvHomeAdmin());
        }

        public void Dispose()
        {
            services.Dispose();
            dir.Dispose();
        }

        [Fact]
        public void IsDataSync_asks_online_and_keeps_only_a_positive_answer()
        {
            using (var sync = new FileSyncManager(services) { BinaryDirPath = dir.Path })
            {
                Assert.False(sync.IsDataSync("c1", true, DataLocations.MP4_480));
                Assert.False(sync.IsDataSync("c1", false, DataLocations.MP4_480));

                fx.StandIn.Blobs["480/c1"] = new byte[] { 1 };
                Assert.True(sync.IsDataSync("c1", true, DataLocations.MP4_480));

                // Kept in Cache\Common\File Sync: known without asking, even after the data is gone online.
                fx.StandIn.Blobs.Remove("480/c1");
                int calls = fx.StandIn.Calls.Count;
                Assert.True(sync.IsDataSync("c1", true, DataLocations.MP4_480));
                Assert.Equal(calls, fx.StandIn.Calls.Count);
                Assert.Single(Directory.GetFiles(Path.Combine(dir.Path, "Cache", "Common", "File Sync"), "SyncFile_*.xml"));
            }
        }

        [Fact]
        public void BrokenDataManager_marks_and_clears_data()
        {
            using (var broken = new BrokenDataManager(services) { BinaryDirPath = dir.Path })
            {
                broken.SetDataStatus("d'1", true);
                Assert.True(broken.IsDataBroken("d'1"));
                Assert.False(broken.IsDataBroken("d2"));
                broken.SetDataStatus("d'1", false);
                Assert.False(broken.IsDataBroken("d'1"));
            }
        }

        [Fact]
        public void CategorySyncManager_pushes_the_changed_categories_and_records_them()
        {
            var root = new CvCategory { ID = 1, Title = "Science" };
            var child = new CvCategory { ID = 2, Title = "Physics", Parent = root };
            using (var categories = new CategorySyncManager(services) { BinaryDirPath = dir.Path })
            {
                Assert.True(categories.SyncUpdatedCategories(new List<CvCategory> { root, child }));

                Assert.True(categories.IsCategorySync(2, child.MetaValue));
                child.Title = "Chemistry";
                Assert.False(categories.IsCategorySync(2, child.MetaValue));
            }
            var sent = fx.StandIn.Categories.Last();
            Assert.Equal("Science->Physics", (string)sent.Element(ElvaRia.Stubs.WsAdmin.WsAdminStandIn.Ns + "Description"));
            Assert.Equal("1", (string)sent.Element(ElvaRia.Stubs.WsAdmin.WsAdminStandIn.Ns + "LocalParentId"));
        }

        [Fact]
        public void RecordSyncManager_keeps_record_sync_info_and_refuses_record_ids_without_a_Home_account()
        {
            using (var calculator = new CvHomeCalculator(user))
            {
                services.AddService(typeof(CvHomeCalculator), calculator);
                using (var records = new RecordSyncManager(services) { BinaryDirPath = dir.Path })
                {
                    Assert.True(records.SaveRecordSyncInfo(7, "meta-7"));
                    Assert.True(records.IsRecordSync(7, "meta-7"));
                    Assert.False(records.IsRecordSync(7, "meta-8"));
                    records.RemoveRecordSyncInfo(7);
                    Assert.False(records.IsRecordSync(7, "meta-7"));

                    // The record GUIDs need a Home account, which the stand-in never validates.
                    var e = Assert.Throws<LibraryRecordException>(() => calculator.CalculateRecordChecksum(7));
                    Assert.Equal("No ADM account found", e.Message);
                }
            }
        }

        [Fact]
        public void NumberList_survives_a_restart_and_expires_after_its_period()
        {
            var id = Guid.NewGuid();
            using (var list = new NumberList(id))
            {
                list.Initialize(new List<long> { 5, 9 });
                list.Add(11);
            }
            using (var again = new NumberList(id) { ValidPeriod = TimeSpan.FromMilliseconds(200) })
            {
                Assert.Equal(new long[] { 5, 9, 11 }, again.GetValues());
                Assert.False(again.IsExpired());
                Thread.Sleep(300);
                Assert.True(again.IsExpired());
                again.Reset();
            }
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class VideoFileInfoTests
    {
        [Fact]
        public void VideoFileInfoManager_keeps_file_facts_by_checksum_in_the_library_data_folder()
        {
            using (var dir = new TempDir())
            using (var values = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Library", "DataPath"))
            {
                values.Set("DataPath", dir.Path);
                using (var infos = new VideoFileInfoManager(null))
                {
                    infos.SetVideoFileInfo(new VideoFileInfo { Checksum = "AB12", Width = 640, Height = 360, Length = 1234, Extension = ".mp4" });
                    var read = infos.GetVideoFileInfo("AB12");
                    Assert.Equal(360, read.Height);
                    Assert.Equal(1234, read.Length);
                    Assert.Null(infos.GetVideoFileInfo("CD34"));
                }
                Assert.True(Directory.Exists(Path.Combine(dir.Path, "Cache")));
            }
        }
    }
}
