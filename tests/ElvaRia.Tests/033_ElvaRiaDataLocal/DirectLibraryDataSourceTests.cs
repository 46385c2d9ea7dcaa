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
    /// DirectLibraryDataSource (037's data source) on a library loaded in memory.
    /// </summary>
    public class DirectLibraryDataSourceTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "edl_" + Guid.NewGuid().ToString("N"));
        private readonly DirectLibraryDataSource source = new DirectLibraryDataSource(null);
        private readonly ElvaRiaVideo ds;

        /// <summary>
        /// Categories 1 "Arts" (permission 1) and 4 "Zoo" (4) at the top, 2 "Music" (2) under 1, and
        /// the broken links 5→7, 7→5, 3→5. Record 10 (video, category 2) has chapters 100 (number 2)
        /// and 101 (number 1, subtitled), resource 110 and tag "jazz"; records 11-14 are one audio,
        /// image collection, learning object and podcast each.
        /// </summary>
        public DirectLibraryDataSourceTests()
        {
            Directory.CreateDirectory(dir);
            ds = source.RawData;
            Category(ds, 1, 0, "Arts", 1);
            Category(ds, 2, 1, "Music", 2);
            Category(ds, 4, 0, "Zoo", 4);
            Category(ds, 5, 7, "Loop A", 0);
            Category(ds, 7, 5, "Loop B", 0);
            Category(ds, 3, 5, "Into loop", 0);
            Record(ds, 10, 2, 1, "Concert", 0).CoverImageFile = "c10.jpg";
            Chapter(ds, 100, 10, 2, 0, "aa");
            Chapter(ds, 101, 10, 1, 1, "bb");
            ds.CV_Resources.Rows.Add(110, 10, 1, "Score", ".pdf", 3L, "cc", 2);
            ds.CV_Tags.Rows.Add(50, "jazz");
            ds.CV_TagMaps.Rows.Add(10, 50);
            Record(ds, 11, 1, 3, "Audio", 0);
            Record(ds, 12, 4, 4, "Pictures", 0);
            Record(ds, 13, 4, 5, "Quiz", 0);
            Record(ds, 14, 4, 6, "Podcast", 0);
            ds.AcceptChanges();
        }

        public void Dispose()
        {
            source.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        [Fact]
        public void CategoryTreeMovesCircularParentsToTheRoot()
        {
            var list = source.GetLibraryCategoryList<CvCategory>();

            Assert.Equal(new[] { 1, 3, 4, 5, 7 }, list[0].Children.Select(c => c.ID).OrderBy(id => id));
            Assert.Same(list[1], list[2].Parent);
            Assert.Same(list[0], list[5].Parent);
            Assert.Same(list[0], list[3].Parent);
            Assert.Equal("Music", source.GetCategoryInfo<CvCategory>(2).Title);
            Assert.Equal(1, source.GetCategoryInfo<CvCategory>(2).Parent.ID);
        }

        [Fact]
        public void RootPermissionCombinesTheTopLevelCategories()
        {
            Assert.Equal(2, source.GetCategoryPermission(2));
            Assert.Equal(1 | 4, source.GetCategoryPermission(0));
            Assert.Equal(1 | 4, source.GetCategoryPermission(99));
        }

        [Fact]
        public void CountsReadTheRecordTypes()
        {
            Assert.Equal(new[] { 1, 1, 1, 1, 1 },
                new[] { source.CountVideos(), source.CountAudios(), source.CountImages(), source.CountLearningObjects(), source.CountPodcasts() });
        }

        [Fact]
        public void RecordIsReadFromTheCache()
        {
            string cache = Path.Combine(dir, "cache");
            Directory.CreateDirectory(Path.Combine(cache, "Cache", "Converted Files"));
            File.WriteAllText(Path.Combine(cache, "Cache", "Converted Files", "bb.mp4"), "converted");
            source.BinaryDirPath = dir;
            source.LocalCacheDirPath = cache;

            using (var pkg = new ClkPackage())
            {
                pkg.ReadLibraryRecord(10, source);

                Assert.Equal("Concert", pkg.Title);
                Assert.Equal("Arts", pkg.Category.Parent.Title);
                Assert.Equal(new[] { 101, 100 }, pkg.Chapters.Select(c => c.ID));
                Assert.Equal(source.BinaryDirPath + @"Files\101.mp4", pkg.Chapters[0].Path);
                Assert.EndsWith(@"Subtitles\101.srt", pkg.Chapters[0].SubtitleFile.Path);
                Assert.Equal("converted", File.ReadAllText(pkg.Chapters[0].CachedData.Path));
                Assert.Null(pkg.Chapters[1].CachedData);
                Assert.Equal(source.BinaryDirPath + @"Resources\110.pdf", pkg.Resources.Single().Path);
                Assert.Equal(source.BinaryDirPath + @"CoverImages\c10.jpg", pkg.CoverImage.Path);
                Assert.Equal("jazz", pkg.Tags.Single().Name);
            }

            var record = new CvdbRecord();
            source.LoadRecordMainInfo(10, record);
            Assert.Equal(2, record.CategoryID);
        }

        [Fact]
        public void RecordInACircularCategoryChainIsRead()
        {
            Record(ds, 15, 5, 1, "Lost", 0);
            source.BinaryDirPath = dir;
            source.LocalCacheDirPath = dir;

            using (var pkg = new ClkPackage())
            {
                pkg.ReadLibraryRecord(15, source);
                Assert.Equal(7, pkg.Category.Parent.ID);
                Assert.Equal(5, pkg.Category.Parent.Parent.ID);
            }
            Assert.Equal(7, source.GetCategoryInfo<CvCategory>(5).Parent.ID);
        }

        [Fact]
        public void MovedCategoryPassesItsPermissionToSubcategoriesAndRecords()
        {
            // The cache step that follows MoveCategory's Jet batch.
            Call(typeof(DirectLibraryDataSource), source, "UpdateCategoryParentCategoryInCache", 1, 4, 6, 1);

            Assert.Equal(4, ds.CV_Categories.Single(c => c.ID == 1).ParentID);
            Assert.All(ds.CV_Categories.Where(c => c.ID == 1 || c.ID == 2), c => Assert.Equal(6, c.PermissionValue));
            Assert.Equal(6, ds.CV_Videos.Single(v => v.ID == 11).PermissionValue);
            Assert.Equal(6, ds.CV_Videos.Single(v => v.ID == 10).PermissionValue);
            Assert.All(ds.CV_VideoChapters, c => Assert.Equal(6, c.PermissionValue));
            Assert.Equal(6, ds.CV_Resources.Single().PermissionValue);
            Assert.Equal(1, ds.CV_Videos.Single(v => v.ID == 10).HomeStatus);
            Assert.Equal(0, ds.CV_Videos.Single(v => v.ID == 12).PermissionValue);
        }

        [Fact]
        public void CategoryOnACircularParentChainIsMovedAndMerged()
        {
            // MoveCategory's Jet batch for 5 (on the loop 5-7), built before the cache is rewired.
            var sql = new System.Collections.Generic.List<string>();
            Call(typeof(DirectLibraryDataSource), source, "GeneratePermissionUpdateQueryForCategories", sql, 5, 6);
            Call(typeof(DirectLibraryDataSource), source, "GenerateHomeStatusUpdateQueryForCategories", sql, 5, 1);
            Assert.Equal(3 * 8 + 3 * 2, sql.Count);

            // The cache step that follows MergeCategories' Jet batch, merging 5 into 4.
            Call(typeof(DirectLibraryDataSource), source, "MergeCategoriesInCache", 5, 4, 6);
            Assert.All(ds.CV_Categories.Where(c => c.ID == 3 || c.ID == 7), c => Assert.Equal(new[] { 4, 6 }, new[] { c.ParentID, c.PermissionValue }));
            Assert.DoesNotContain(ds.CV_Categories, c => c.ID == 5);
        }

        [Fact]
        public void MovedRecordTakesThePermissionAndTheSyncFlagOnce()
        {
            // The cache step that follows MoveRecordContent's Jet batch, run twice.
            Call(typeof(DirectLibraryDataSource), source, "UpdateRecordCategoryInCache", ClkPackage.ObjectType.Video, 10, 4, 3, 1);
            Call(typeof(DirectLibraryDataSource), source, "UpdateRecordCategoryInCache", ClkPackage.ObjectType.Video, 10, 4, 3, 1);

            var record = ds.CV_Videos.Single(v => v.ID == 10);
            Assert.Equal(new[] { 4, 3, 1 }, new[] { record.CategoryID, record.PermissionValue, record.HomeStatus });
            Assert.All(ds.CV_VideoChapters, c => Assert.Equal(3, c.PermissionValue));
            Assert.Equal(3, ds.CV_Resources.Single().PermissionValue);
        }

        [Fact]
        public void FailedDatabaseWriteLeavesTheCacheAlone()
        {
            source.DatabaseFilePath = Path.Combine(dir, "missing.mdb");

            Assert.ThrowsAny<Exception>(() => source.MoveCategory(2, 4, 6, 1));
            Assert.ThrowsAny<Exception>(() => source.UpdateRecordTitle(10, "Renamed"));

            Assert.Equal(1, ds.CV_Categories.Single(c => c.ID == 2).ParentID);
            Assert.Equal("Concert", ds.CV_Videos.Single(v => v.ID == 10).VideoTitle);
        }
    }
}
