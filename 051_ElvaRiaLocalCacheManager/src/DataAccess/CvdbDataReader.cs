/*
 * Reads categories, videos and chapters from a library data source and turns database rows into
 * plain data objects for ICvdbDataReader callers. The data source is created lazily from the three
 * path properties, so those must be set before LoadLibraryData or any query first touches it;
 * later path changes do not reach an existing source. Every query filters RawData tables in memory
 * and maps rows through the GetXData helpers. It returns null for a missing single item and an
 * empty array when there are no children. The reader also serves as a service provider backed by
 * its own child container.
 */
using ElvaRia.LocalCache.Manager.DataAccess.Models;
using ElvaRia.Data.Local;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel.Design;
using System.IO;
using ElvaRia.Library.Api.Client.Utilities;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Components.Data;

namespace ElvaRia.LocalCache.Manager.DataAccess
{
    public class CvdbDataReader : IDisposable, IServiceProvider, ICvdbDataReader
    {
        bool disposed;
        ServiceContainer services;

        string _binaryDirPath;
        string _databaseFilePath;
        string _localCacheDirPath;
        Lazy<DirectLibraryDataSource> _datasource;

        public string BinaryDirPath
        {
            get { return _binaryDirPath; }
            set
            {
                if (_binaryDirPath != value)
                {
                    // Stores the absolute form of the path, and the comparison is against that
                    // stored form. Assigning null while the field is still null skips the call. An
                    // empty string, or null after a value is set, reaches Path.GetFullPath, which
                    // throws.
                    _binaryDirPath = Path.GetFullPath(value);
                }
            }
        }
        public string DatabaseFilePath
        {
            get { return _databaseFilePath; }
            set
            {
                if (_databaseFilePath != value)
                {
                    // Same normalisation and null or empty handling as BinaryDirPath.
                    _databaseFilePath = Path.GetFullPath(value);
                }
            }
        }
        public string LocalCacheDirPath
        {
            get { return _localCacheDirPath; }
            set
            {
                if (_localCacheDirPath != value)
                {
                    // Same normalisation and null or empty handling as BinaryDirPath.
                    _localCacheDirPath = Path.GetFullPath(value);
                }
            }
        }

        public CvdbDataReader(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            // The factory reads the path fields when Value is first accessed, not now, so the
            // values assigned between construction and first use are the ones the source gets.
            _datasource = new Lazy<DirectLibraryDataSource>(
                () => new DirectLibraryDataSource(this)
                {
                    BinaryDirPath = _binaryDirPath,
                    DatabaseFilePath = _databaseFilePath,
                    LocalCacheDirPath = _localCacheDirPath
                }
            );
        }

        /// <summary>
        /// A reader over a data source that is already filled (tests: an in-memory library).
        /// </summary>
        internal CvdbDataReader(IServiceProvider parentProvider, DirectLibraryDataSource dataSource)
        {
            services = new ServiceContainer(parentProvider);
            // Paths later set on this reader are never passed to a data source supplied here.
            _datasource = new Lazy<DirectLibraryDataSource>(() => dataSource);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        ~CvdbDataReader()
        {
            Dispose(false);
        }
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // Failures in either disposal are swallowed so the other one still runs and
                // disposed is still set.
                try { services.Dispose(); }
                catch { }
                try
                {
                    // Checking IsValueCreated avoids building the data source only to dispose it.
                    if (_datasource.IsValueCreated)
                    {
                        _datasource.Value.Dispose();
                    }
                }
                catch { }
                disposed = true;
            }
        }
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                // Lookups go to the reader's own container, which falls back to the parent
                // provider given at construction.
                return services.GetService(serviceType);
            }
            return null;
        }

        #region ICvdbDataReader

        CategoryData ICvdbDataReader.GetCategory(int categoryId)
        {
            return GetCategoryFromDataSource(categoryId);
        }
        CategoryData[] ICvdbDataReader.GetChildCategories(int categoryId)
        {
            return GetChildCategoriesDataSource(categoryId);
        }
        VideoData[] ICvdbDataReader.GetChildVideos(int categoryId)
        {
            return GetChildVideosFromDataSource(categoryId);
        }
        VideoData ICvdbDataReader.GetVideo(int videoId)
        {
            return GetVideoFromDataSource(videoId);
        }
        ChapterData[] ICvdbDataReader.GetVideoChapters(int videoId)
        {
            return GetVideoChaptersFromDataSource(videoId);
        }
        ChapterData[] ICvdbDataReader.GetAudioChapters(int recordId)
        {
            return GetAudioChaptersFromDataSource(recordId);
        }
        ChapterData ICvdbDataReader.GetChapter(int chapterId)
        {
            return GetChapterFromDataSource(chapterId);
        }

        #endregion

        public void LoadLibraryData()
        {
            // The first call here creates the data source, using whatever paths are set at that
            // moment.
            _datasource.Value.LoadAllLibraryContent();
        }

        CategoryData GetCategoryData(ElvaRiaPackageUtil.ElvaRiaVideo.CV_CategoriesRow categoryRow)
        {
            CategoryData categoryData = new CategoryData()
            {
                Id = categoryRow.ID,
                ParentId = categoryRow.ParentID,
                Title = categoryRow.CategoryTitle
            };
            return categoryData;
        }
        VideoData GetVideoData(ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow videoRow)
        {
            var homeUrl = videoRow.HomeURL;
            // An empty or missing home URL gives a null tracking code without calling
            // LinkController.
            var trackingCode = String.IsNullOrEmpty(homeUrl) ? null : LinkController.GetTrackingCode(homeUrl);
            var videoData = new VideoData()
            {
                Id = videoRow.ID,
                ObjectType = videoRow.ObjectTypeID,
                ParentId = videoRow.CategoryID,
                Title = videoRow.VideoTitle,
                TrackingCode = trackingCode
            };
            return videoData;
        }
        ChapterData GetChapterData(ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideoChaptersRow chapterRow)
        {
            // FileSize is scaled by 1024 in long arithmetic; for example, FileSize 2048 gives
            // 2,097,152.
            long approximateSize = 1024L * chapterRow.FileSize;
            var chapterData = new ChapterData()
            {
                Id = chapterRow.ID,
                ParentId = chapterRow.VideoID,
                Title = chapterRow.ChapterTitle,
                ApproximateSize = approximateSize,
                Checksum = chapterRow.Checksum,
                FileExtension = chapterRow.FileExtension,
            };
            return chapterData;
        }
        ChapterData GetChapterData(ElvaRiaPackageUtil.ElvaRiaVideo.CV_AudioChaptersRow audioChapterRow)
        {
            // Same 1024 scaling as for video chapters. Here ParentId is the audio record id rather
            // than a video id.
            long approximateSize = 1024 * audioChapterRow.FileSize;
            var chapterData = new ChapterData()
            {
                Id = audioChapterRow.ID,
                ParentId = audioChapterRow.AudioID,
                Title = audioChapterRow.ChapterTitle,
                ApproximateSize = approximateSize,
                Checksum = audioChapterRow.Checksum,
                FileExtension = audioChapterRow.FileExtension,
            };
            return chapterData;
        }

        CategoryData GetCategoryFromDataSource(int categoryId)
        {
            // Returns null when no category has the id; if ids repeat, FirstOrDefault takes the
            // first match.
            var categoryRow = _datasource.Value.RawData.CV_Categories.FirstOrDefault(cr => cr.ID == categoryId);
            if (categoryRow == null)
                return null;
            return GetCategoryData(categoryRow);
        }
        CategoryData[] GetChildCategoriesDataSource(int categoryId)
        {
            // OrderBy is a stable sort, and each later call becomes the primary key. The result is
            // therefore ordered by CategoryTitle with ID breaking ties: rows B(1), A(5), A(2) come
            // out as A(2), A(5), B(1).
            var categoryRows = _datasource.Value.RawData.CV_Categories.Where(
                cr => cr.ParentID == categoryId).OrderBy(cr => cr.ID).OrderBy(cr => cr.CategoryTitle);

            var children = new List<CategoryData>();
            foreach (var cr in categoryRows)
            {
                children.Add(GetCategoryData(cr));
            }
            return children.ToArray();
        }

        VideoData[] GetChildVideosFromDataSource(int categoryId)
        {
            // Only rows with ObjectTypeID 1 or 3 are returned. Ordering is by VideoTitle, then by
            // ID, as with categories.
            var videoRows = _datasource.Value.RawData.CV_Videos.Where(
                rr => rr.CategoryID == categoryId && (rr.ObjectTypeID == 1 || rr.ObjectTypeID == 3)
                ).OrderBy(rr => rr.ID).OrderBy(rr => rr.VideoTitle);

            var children = new List<VideoData>();
            foreach (var vr in videoRows)
            {
                children.Add(GetVideoData(vr));
            }
            return children.ToArray();
        }
        VideoData GetVideoFromDataSource(int videoId)
        {
            var videoRow = _datasource.Value.RawData.CV_Videos.FirstOrDefault(vr => vr.ID == videoId);
            if (videoRow == null)
                return null;
            return GetVideoData(videoRow);
        }
        ChapterData[] GetVideoChaptersFromDataSource(int videoId)
        {
            // The final order is ChapterNumber, then ChapterTitle, then ID, since each later
            // stable OrderBy becomes the primary key.
            var chapterRows = _datasource.Value.RawData.CV_VideoChapters.Where(
                cr => cr.VideoID == videoId).OrderBy(cr => cr.ID).OrderBy(cr => cr.ChapterTitle).OrderBy(cr => cr.ChapterNumber);

            var children = new List<ChapterData>();
            foreach (var cr in chapterRows)
            {
                children.Add(GetChapterData(cr));
            }

            return children.ToArray();
        }
        ChapterData[] GetAudioChaptersFromDataSource(int recordId)
        {
            // Audio chapters use the same ChapterNumber, title and ID ordering as video chapters.
            var audioChapterRows = _datasource.Value.RawData.CV_AudioChapters.Where(
                cr => cr.AudioID == recordId).OrderBy(cr => cr.ID).OrderBy(cr => cr.ChapterTitle).OrderBy(cr => cr.ChapterNumber);

            var children = new List<ChapterData>();
            foreach (var cr in audioChapterRows)
            {
                children.Add(GetChapterData(cr));
            }

            return children.ToArray();
        }
        ChapterData GetChapterFromDataSource(int chapterId)
        {
            // Searches only the video chapter table, so an id found only among audio chapters
            // gives null.
            var chapterRow = _datasource.Value.RawData.CV_VideoChapters.FirstOrDefault(cr => cr.ID == chapterId);
            if (chapterRow == null)
                return null;
            return GetChapterData(chapterRow);
        }

    }
}
