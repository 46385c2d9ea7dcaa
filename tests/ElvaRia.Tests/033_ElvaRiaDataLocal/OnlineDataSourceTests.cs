using System;
using System.IO;
using System.Linq;
using ElvaRia.Data.Local;
using ElvaRiaPackageUtil;
using Xunit;
using static ElvaRia.Tests.DataLocal.LibraryFixture;

namespace ElvaRia.Tests.DataLocal
{
    /// <summary>
    /// The online publishing views of 027 (service) and 038 (manager) on a library loaded in memory.
    /// HomeStatus flags: 1 synchronised, 4 uploaded (valid link), 8 cache created.
    /// </summary>
    public class OnlineDataSourceTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "edo_" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
        private readonly DirectLibraryOnlineServiceDataSource service = new DirectLibraryOnlineServiceDataSource(null);

        public OnlineDataSourceTests()
        {
            Fill(service.RawData);
            service.BinaryDirPath = dir;
            service.LocalCacheDirPath = dir;
        }

        /// <summary>
        /// Category 1 with 2 below it. Records (video unless told): 20 synced, LocationRef one past
        /// a 9138 multiple, licence key "K"; 21 synced, LocationRef one past an 8379 multiple; 22
        /// synced + uploaded + cached with a home link, chapters 200 (subtitled) and 201; 23
        /// uploaded only; 24 synced but the vendor's own record; 25 synced audio in category 2;
        /// 26 synced with no category row.
        /// </summary>
        private static void Fill(ElvaRiaVideo ds)
        {
            Category(ds, 1, 0, "Top", 1);
            Category(ds, 2, 1, "Sub", 1);
            var r20 = Record(ds, 20, 1, 1, "Twenty", 1);
            r20.LocationRef = 20 * 9138 + 1;
            r20.LicenseKey = "K";
            Record(ds, 21, 1, 1, "TwentyOne", 1).LocationRef = 21 * 8379 + 1;
            Record(ds, 22, 1, 1, "TwentyTwo", 1 | 4 | 8).HomeURL = "http://127.0.0.1/22";
            Chapter(ds, 200, 22, 1, 1, "c0");
            Chapter(ds, 201, 22, 2, 0, "c1");
            Record(ds, 23, 1, 1, "TwentyThree", 4).SourceURL = "http://source.example/";
            Record(ds, 24, 1, 1, "Vendor", 1).SourceURL = "http://home.vendor.example/";
            Record(ds, 25, 2, 3, "Audio", 1);
            Record(ds, 26, 9, 1, "Orphan", 1);
            ds.AcceptChanges();
        }

        public void Dispose()
        {
            service.Dispose();
        }

        [Fact]
        public void PublishingListsFollowTheHomeStatusFlags()
        {
            Assert.Equal(new[] { 20, 21, 22, 25 }, service.GetSyncVideoList().Keys.OrderBy(k => k));
            Assert.Equal(new[] { 22 }, service.GetSyncUploadedVideoList().Keys);
            Assert.Equal(new[] { 23 }, service.GetUnsyncUploadedVideoList().Keys);
            Assert.Equal(new[] { 22 }, service.GetCompletedVideoList().Keys);
            Assert.Equal(new[] { 20 }, service.GetVideosWithNonNullLicenseKey().Keys);

            var online = service.GetOnlineSyncedVideos().Single();
            Assert.Equal(22, online.Id);
            Assert.Equal(Path.Combine(dir, "Files\\", "201.mp4"), online.Chapters.Single(c => c.Id == 201).Path);
        }

        [Fact]
        public void RecordsFailingTheLicenceMultiplesStayOutOfTheLicenceLists()
        {
            Assert.Empty(service.GetLicensedUnsyncVideoList());
            Assert.Empty(service.GetUnlicensedUnSyncVideoList());
        }

        [Fact]
        public void ChaptersWithSubtitleAreReadFromTheSyncedRecords()
        {
            Assert.Equal(new[] { 200 }, service.GetChaptersWithSubtitle().Keys);
        }

        [Fact]
        public void HomeLinkAddsTheValidLinkFlagOnce()
        {
            var row = service.RawData.CV_Videos.Single(v => v.ID == 20);

            // The cache step that follows UpdateRecordHomeLinks' Jet transaction.
            Call(typeof(DirectLibraryOnlineServiceDataSource), service, "UpdateRecordHomeLinksInCache", 20, "http://127.0.0.1/d", "<i/>");
            Call(typeof(DirectLibraryOnlineServiceDataSource), service, "UpdateRecordHomeLinksInCache", 20, "http://127.0.0.1/d", "<i/>");

            Assert.Equal(1 | 4, row.HomeStatus);
            Assert.Equal("http://127.0.0.1/d", row.HomeURL);
        }

        [Fact]
        public void ChecksumLookupLeavesTheCachedChaptersAlone()
        {
            // GetVideoIdsWithInvalidChapterChecksum's lookup; Jet does not run here, so it stops at its read.
            Assert.ThrowsAny<Exception>(() => Call(typeof(DirectLibraryOnlineServiceDataSource), service, "GetRecordIdsByVideoChapterChecksum", null, "c0"));
            Assert.Equal(new[] { 200, 201 }, service.RawData.CV_VideoChapters.Select(c => c.ID));
        }

        [Fact]
        public void ManagerCascadesAFlagOverCategoriesAndTheirVideos()
        {
            using (var manager = new DirectLibraryOnlineManagerDataSource(null))
            {
                Fill(manager.RawData);
                Category(manager.RawData, 5, 7, "Loop A", 0);
                Category(manager.RawData, 7, 5, "Loop B", 0);
                manager.RawData.AcceptChanges();

                var list = manager.GetLibraryCategoryList<CvCategory>();
                Assert.Equal(new[] { 1, 5, 7 }, list[0].Children.Select(c => c.ID).OrderBy(id => id));
                Assert.Same(list[1], list[2].Parent);

                // The cache steps that follow the Jet batches of the category cascades.
                Call(typeof(DirectLibraryOnlineManagerDataSource), manager, "UpdateCategoriesHomeStatusInCacheCascade", 1, 2, true);
                Call(typeof(DirectLibraryOnlineManagerDataSource), manager, "UpdateCategoryRecordHomeStatusInCache", 1, 2, true);
                Call(typeof(DirectLibraryOnlineManagerDataSource), manager, "UpdateCategoryRecordHomeStatusInCache", 1, 2, true);
                Call(typeof(DirectLibraryOnlineManagerDataSource), manager, "UpdateCategoriesHomeStatusInCacheCascade", 5, 2, true);

                Assert.All(manager.RawData.CV_Categories, c => Assert.Equal(2, c.HomeStatus));
                Assert.Equal(1 | 2, manager.RawData.CV_Videos.Single(v => v.ID == 20).HomeStatus);
                Assert.Equal(1 | 2 | 4 | 8, manager.RawData.CV_Videos.Single(v => v.ID == 22).HomeStatus);
                Assert.Equal(1, manager.RawData.CV_Videos.Single(v => v.ID == 25).HomeStatus);
            }
        }
    }
}
