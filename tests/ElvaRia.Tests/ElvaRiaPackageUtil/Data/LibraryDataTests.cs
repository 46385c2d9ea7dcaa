using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.ElvaRiaPackageUtilTests
{
    /// <summary>
    /// The library DataSet and the reading of records from it, all in memory (Jet does not run here).
    /// </summary>
    public class LibraryDataTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "epud_" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;

        public void Dispose()
        {
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        /// <summary>
        /// A library with category 2 under 1, series 3, tags 11 "beta" and 12 "alpha", and video 7
        /// with chapters 21 (number 2) and 20 (number 5, subtitled) and resource 30.
        /// </summary>
        private static ElvaRiaVideo CreateLibrary()
        {
            var ds = new ElvaRiaVideo();
            AddCategory(ds, 1, 0, "Science");
            AddCategory(ds, 2, 1, "Physics");
            ds.CV_Series.Rows.Add(3, "Cosmos");
            ds.CV_Tags.Rows.Add(11, "beta");
            ds.CV_Tags.Rows.Add(12, "alpha");

            var video = ds.CV_Videos.NewCV_VideosRow();
            video.ID = 7;
            video.CategoryID = 2;
            video.SeriesID = 3;
            video.ObjectTypeID = 1;
            video.VideoTitle = "Stars";
            video.ProdYear = "1999";
            video.ItemCode = "IC-7";
            video.CoverImageFile = "cover7.jpg";
            video.HomeURL = "http://home/7";
            video.HomeEmbeddedLink = "<iframe/>";
            video.LocationRef = 63966;
            video.Exportable = 1;
            video.HomeStatus = 5;
            video.BroadcastDateTime = new DateTime(2010, 1, 2);
            ds.CV_Videos.AddCV_VideosRow(video);

            AddChapter(ds, 21, 7, 2, "Second", 0);
            AddChapter(ds, 20, 7, 5, "Fifth", 1);

            var resource = ds.CV_Resources.NewCV_ResourcesRow();
            resource.ID = 30;
            resource.VideoID = 7;
            resource.ResourceOrder = 1;
            resource.ResourceTitle = "Notes";
            resource.Filename = ".pdf";
            resource.FileSize = 2;
            ds.CV_Resources.AddCV_ResourcesRow(resource);

            ds.CV_TagMaps.Rows.Add(7, 11);
            ds.CV_TagMaps.Rows.Add(7, 12);
            ds.AcceptChanges();
            return ds;
        }

        private static void AddCategory(ElvaRiaVideo ds, int id, int parentId, string title)
        {
            var row = ds.CV_Categories.NewCV_CategoriesRow();
            row.ID = id;
            row.ParentID = parentId;
            row.CategoryTitle = title;
            row.PermissionValue = 3;
            ds.CV_Categories.AddCV_CategoriesRow(row);
        }

        private static void AddChapter(ElvaRiaVideo ds, int id, int videoId, int number, string title, int subtitle)
        {
            var row = ds.CV_VideoChapters.NewCV_VideoChaptersRow();
            row.ID = id;
            row.VideoID = videoId;
            row.ChapterNumber = number;
            row.ChapterTitle = title;
            row.FileExtension = ".mp4";
            row.FileSize = 10;
            row.SubtitleAvailable = subtitle;
            row.Checksum = "C" + id;
            ds.CV_VideoChapters.AddCV_VideoChaptersRow(row);
        }

        [Fact]
        public void DeletingOrRenumberingAVideoCascadesToItsChildRows()
        {
            using (var ds = CreateLibrary())
            {
                var video = ds.CV_Videos.First(r => r.ID == 7);
                Assert.Equal("Physics", video.CV_CategoriesRow.CategoryTitle);
                Assert.Same(video, ds.CV_VideoChapters.First().CV_VideosRow);

                video.ID = 70;
                Assert.All(ds.CV_VideoChapters, c => Assert.Equal(70, c.VideoID));
                Assert.Equal(70, ds.CV_Resources[0].VideoID);

                video.Delete();
                Assert.All(ds.CV_VideoChapters, c => Assert.Equal(System.Data.DataRowState.Deleted, c.RowState));
                Assert.All(ds.CV_TagMaps, m => Assert.Equal(System.Data.DataRowState.Deleted, m.RowState));
                Assert.Equal(2, ds.CV_Tags.Count);
            }
        }

        [Fact]
        public void NewRowsGetTemporaryNegativeIds()
        {
            using (var ds = new ElvaRiaVideo())
            {
                var row = ds.CV_Categories.NewCV_CategoriesRow();
                ds.CV_Categories.AddCV_CategoriesRow(row);
                Assert.True(row.ID < 0);
                Assert.Null(row.CategoryTitle);
            }
        }

        [Fact]
        public void RecordMainInfoMapsTheVideoColumns()
        {
            using (var ds = CreateLibrary())
            {
                var record = new CvdbRecord();
                CvdbReader.LoadCvDbRecordMainInfo(ds.CV_Videos[0], record);

                Assert.Equal(7, record.ID);
                Assert.Equal("Stars", record.Title);
                Assert.Equal("1999", record.Year);
                Assert.Equal("IC-7", record.Identifier);
                Assert.Equal("cover7.jpg", record.CoverImageFileName);
                Assert.Equal("http://home/7", record.HomeDirectLink);
                Assert.Equal("<iframe/>", record.HomeHtmlLink);
                Assert.Equal(63966L, record.LocationReference);
                Assert.Equal(ClkPackage.ObjectType.Video, record.Package_Type);
                Assert.True(record.IsExportable);
                Assert.Equal(new DateTime(2010, 1, 2), record.DateBroadcast);
                Assert.True(record.Synchronized);
                Assert.True(record.Uploaded);

                ds.CV_Videos[0]["BroadcastDateTime"] = DBNull.Value;
                CvdbReader.LoadCvDbRecordMainInfo(ds.CV_Videos[0], record);
                Assert.Null(record.DateBroadcast);
            }
        }

        [Fact]
        public void TransformsFillTheCategoryTreeAndReturnNullForNoRow()
        {
            using (var ds = CreateLibrary())
            {
                var parentChild = new Dictionary<int, List<int>>();
                var childParent = new Dictionary<int, int>();
                foreach (var row in ds.CV_Categories)
                    CvdbReader.TransformCategoryInfo<CvCategory>(row, parentChild, childParent);

                Assert.Equal(new[] { 1 }, parentChild[0]);
                Assert.Equal(new[] { 2 }, parentChild[1]);
                Assert.Equal(1, childParent[2]);
                Assert.Null(CvdbReader.TransformCategoryInfo<CvCategory>(null, parentChild, null));
                Assert.Null(CvdbReader.TransformVideoChapterInfo<ClkPackage.Chapter>(null));

                var chapter = CvdbReader.TransformVideoChapterInfo<ClkPackage.Chapter>(ds.CV_VideoChapters[0]);
                Assert.Equal(10 * 1024L, chapter.Size);
                Assert.Equal(7, chapter.RecordID);
                Assert.Equal(".pdf", CvdbReader.TransformResourceInfo<ClkPackage.Resource>(ds.CV_Resources[0]).Extension);
            }
        }

        [Fact]
        public void LoadRecordInfoBuildsThePackageFromTheLibrary()
        {
            using (var ds = CreateLibrary())
            using (var reader = new CvdbReaderFromDataSet { BinaryDirPath = dir, LocalCacheDirPath = dir })
            using (var pkg = new ClkPackage())
            {
                Directory.CreateDirectory(dir + "Cache/Converted Files");
                File.WriteAllBytes(dir + "Cache/Converted Files/C20_Normal.wmv", new byte[3]);
                reader.LoadLibraryContent(ds);

                pkg.ReadLibraryRecord(7, reader);

                Assert.Equal("Stars", pkg.Title);
                Assert.Equal("Physics", pkg.Category.Title);
                Assert.Equal("Science", pkg.Category.Parent.Title);
                Assert.Equal(0, pkg.Category.Parent.Parent.ID);
                Assert.Equal("Cosmos", pkg.Series.Name);
                Assert.Equal(dir + @"CoverImages\cover7.jpg", pkg.CoverImage.Path);
                Assert.Equal(new[] { "Second", "Fifth" }, pkg.Chapters.Select(c => c.Title));
                Assert.Equal(new[] { 1, 2 }, pkg.Chapters.Select(c => c.Number));
                Assert.Equal(dir + @"Files\21.mp4", pkg.Chapters[0].Path);
                Assert.Null(pkg.Chapters[0].SubtitleFile);
                Assert.Equal(dir + @"Subtitles\20.srt", pkg.Chapters[1].SubtitleFile.Path);
                Assert.Same(pkg, pkg.Chapters[1].Record);
                Assert.Equal(dir + @"Resources\30.pdf", pkg.Resources.Single().Path);
                Assert.Equal(new[] { "alpha", "beta" }, pkg.Tags.Select(t => t.Name));
                Assert.Null(pkg.Chapters[0].CachedData);
                Assert.Equal(3, pkg.Chapters[1].CachedData.Size);
            }
        }

        [Fact]
        public void GetRecordMainInfoDropsRepeatsAndUnsavedRows()
        {
            using (var ds = CreateLibrary())
            using (var reader = new CvdbReaderFromDataSet())
            {
                var unsaved = ds.CV_Videos.NewCV_VideosRow();
                ds.CV_Videos.AddCV_VideosRow(unsaved);
                var rows = new[] { ds.CV_Videos[0], unsaved, ds.CV_Videos[0] };

                var records = reader.GetRecordMainInfo<CvdbRecord>(rows);

                Assert.Equal(new[] { 7 }, records.Select(r => r.ID));
            }
        }

        [Fact]
        public void MetaValueChangesWithAField()
        {
            using (var ds = CreateLibrary())
            using (var reader = new CvdbReaderFromDataSet())
            using (var pkg = new ClkPackage { ContentCacheRequired = false })
            {
                reader.LoadLibraryContent(ds);
                pkg.ReadLibraryRecord(7, reader);
                string before = pkg.MetaValue;
                Assert.Equal(before, pkg.MetaValue);

                pkg.HomeStatus = 0;
                Assert.Equal(before, pkg.MetaValue);
                pkg.Description = "changed";
                Assert.NotEqual(before, pkg.MetaValue);

                var category = pkg.Category;
                string categoryBefore = category.MetaValue;
                category.Title = "Chemistry";
                Assert.NotEqual(categoryBefore, category.MetaValue);
            }
        }

        [Fact]
        public void ObjectTypesMatchTheStoredObjectTypeIds()
        {
            Assert.Equal(1, (int)ClkPackage.ObjectType.Video);
            Assert.Equal(ClkPackage.ObjectType.Video, ClkPackage.ObjectType.ScreenMedia);
            Assert.Equal(3, (int)ClkPackage.ObjectType.Audio);
            Assert.Equal(ClkPackage.ObjectType.Audio, ClkPackage.ObjectType.ScreenAudio);
            Assert.Equal(4, (int)ClkPackage.ObjectType.ImageCollection);
            Assert.Equal(5, (int)ClkPackage.ObjectType.LearningObject);
            Assert.Equal(6, (int)ClkPackage.ObjectType.Podcast);
            Assert.NotEqual(ClkPackage.ObjectType.Chapter, ClkPackage.ObjectType.Audio_Chapter);
        }

        [Fact]
        public void TheLicenceStampIsRefused()
        {
            using (var writer = new CvdbWriter(Path.Combine(dir, "CVDB.mdb")))
            {
                Assert.Throws<NotSupportedException>(() => writer.UpdateElvaRiaLicenseDetails(7));
            }
        }
    }
}
