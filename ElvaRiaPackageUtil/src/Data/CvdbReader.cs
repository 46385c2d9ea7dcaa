using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// Loads a library record into a package (033's data sources, CvdbReaderFromDataSet).
    /// </summary>
    public interface ICvdbReader
    {
        void LoadRecordInfo(int id, ClkPackage clkPkg);
    }

    /// <summary>
    /// Turns rows of the library DataSet into the record model. Each Transform returns null for a
    /// null row. The instance reads categories from a database file.
    /// </summary>
    public class CvdbReader : IDisposable
    {
        private readonly string databasePath;

        public CvdbReader(string databasePath)
        {
            this.databasePath = databasePath;
        }

        /// <summary>
        /// The category with the given ID from the database; with withParents its Parent chain
        /// up to the root (a parent holding only ID 0). Null when there is no such category.
        /// </summary>
        public CvCategory GetCategoryInfo(int id, bool withParents)
        {
            using (Database db = new Database(this.databasePath) { IsReadOnly = true })
            using (ElvaRiaVideo ds = new ElvaRiaVideo() { EnforceConstraints = false })
            {
                DataSet set = ds;
                db.Fill(ref set, ds.CV_Categories.TableName, "SELECT * FROM CV_Categories");
                return GetCategoryInfo<CvCategory>(ds, id, withParents);
            }
        }

        internal static T GetCategoryInfo<T>(ElvaRiaVideo ds, int id, bool withParents) where T : ICvCategory, new()
        {
            var childParent = new Dictionary<int, int>();
            var visited = new HashSet<int>();
            T category = TransformCategoryInfo<T>(ds.CV_Categories.FirstOrDefault(c => c.ID == id), null, childParent);
            ICvCategory child = category;
            while (withParents && child != null && visited.Add(child.ID))
            {
                int parentId;
                childParent.TryGetValue(child.ID, out parentId);
                T parent = parentId > 0 ? TransformCategoryInfo<T>(ds.CV_Categories.FirstOrDefault(c => c.ID == parentId), null, childParent) : default(T);
                if (parent == null)
                {
                    parent = new T();
                    parent.ID = parentId;
                    child.Parent = parent;
                    break;
                }
                child.Parent = parent;
                child = parent;
            }
            return category;
        }

        public static void LoadCvDbRecordMainInfo(ElvaRiaVideo.CV_VideosRow row, ICvdbRecord record)
        {
            record.ID = row.ID;
            record.Title = row.VideoTitle;
            record.CategoryID = row.CategoryID;
            record.SeriesID = row.SeriesID;
            record.Package_Type = (ClkPackage.ObjectType)row.ObjectTypeID;
            record.CoverImageFileName = row.CoverImageFile;
            record.Duration = row.Duration;
            record.Year = row.ProdYear;
            record.Producer = row.Producer;
            record.Publisher = row.Publisher;
            record.Distributor = row.Distributor;
            record.Source = row.Source;
            record.SourceUrl = row.SourceURL;
            record.Identifier = row.ItemCode;
            record.Description = row.Description;
            record.GradeLevel = row.GradeLevel;
            record.CopyrightNotice = row.CopyrightNotice;
            record.LocationReference = (long)row.LocationRef;
            record.LicenseKey = row.LicenseKey;
            record.ProtectedValue = row._Protected;
            record.ProtectedKey = row.ProtectedKey;
            record.Attributes = row.Attributes;
            record.IsExportable = row.Exportable != 0;
            record.IntendedAudienceValue = row.IntendedAudienceValue;
            record.AudienceRatingID = row.AudienceRatingID;
            record.PermissionValue = row.PermissionValue;
            record.GlobalID = row.GlobalID;
            record.HomeID = row.HomeID;
            record.HomeStatus = row.HomeStatus;
            record.HomeDirectLink = row.HomeURL;
            record.HomeHtmlLink = row.HomeEmbeddedLink;
            record.DateBroadcast = row.IsBroadcastDateTimeNull() ? null : row.BroadcastDateTime;
        }

        /// <summary>
        /// Also records the row's place in the tree: parentChild[ParentID] gets the ID, and
        /// childParent[ID] = ParentID (either dictionary may be null).
        /// </summary>
        public static T TransformCategoryInfo<T>(ElvaRiaVideo.CV_CategoriesRow row, Dictionary<int, List<int>> parentChild, Dictionary<int, int> childParent)
            where T : ICvCategory, new()
        {
            if (row == null)
                return default(T);
            T category = new T();
            category.ID = row.ID;
            category.Title = row.CategoryTitle;
            category.HomeStatus = row.HomeStatus;
            category.PermissionValue = row.PermissionValue;
            if (parentChild != null)
            {
                List<int> children;
                if (!parentChild.TryGetValue(row.ParentID, out children))
                    parentChild.Add(row.ParentID, children = new List<int>());
                if (!children.Contains(row.ID))
                    children.Add(row.ID);
            }
            if (childParent != null)
                childParent[row.ID] = row.ParentID;
            return category;
        }

        public static T TransformSeriesInfo<T>(ElvaRiaVideo.CV_SeriesRow row) where T : CvSeries, new()
        {
            return row == null ? null : new T { ID = row.ID, Name = row.SeriesTitle };
        }

        public static T TransformTagInfo<T>(ElvaRiaVideo.CV_TagsRow row) where T : CvTag, new()
        {
            return row == null ? null : new T { ID = row.ID, Name = row.TagTitle };
        }

        public static T TransformLessonInfo<T>(ElvaRiaVideo.CV_LessonsRow row) where T : CvLesson, new()
        {
            return row == null ? null : new T { ID = row.LessonID, Name = row.Name };
        }

        /// <summary>
        /// Sizes are stored in kilobytes; the file's size is taken as that many times 1024 bytes.
        /// </summary>
        public static T TransformVideoChapterInfo<T>(ElvaRiaVideo.CV_VideoChaptersRow row) where T : ClkPackage.Chapter, new()
        {
            if (row == null)
                return null;
            return new T
            {
                ID = row.ID,
                RecordID = row.VideoID,
                Number = row.ChapterNumber,
                Time = row.ChapterTime,
                Title = row.ChapterTitle,
                Extension = row.FileExtension,
                Size = row.FileSize * 1024L,
                FileStatus = row.FileStatus,
                Permission = row.PermissionValue,
                SubtitleAvailable = row.SubtitleAvailable != 0,
                Checksum = row.Checksum,
            };
        }

        public static T TransformAudioChapterInfo<T>(ElvaRiaVideo.CV_AudioChaptersRow row) where T : ClkPackage.Audio, new()
        {
            if (row == null)
                return null;
            return new T
            {
                ID = row.ID,
                RecordID = row.AudioID,
                Number = row.ChapterNumber,
                Time = row.ChapterTime,
                Title = row.ChapterTitle,
                Extension = row.FileExtension,
                Size = row.FileSize * 1024L,
                FileStatus = row.FileStatus,
                Permission = row.PermissionValue,
                Checksum = row.Checksum,
            };
        }

        public static T TransformImageCollectionInfo<T>(ElvaRiaVideo.CV_ImageFilesRow row) where T : ClkPackage.Image, new()
        {
            if (row == null)
                return null;
            return new T
            {
                ID = row.ID,
                RecordID = row.ImageID,
                Number = row.ImageNumber,
                Title = row.ImageTitle,
                Extension = row.FileExtension,
                Size = row.FileSize * 1024L,
                Permission = row.PermissionValue,
                Checksum = row.Checksum,
            };
        }

        public static T TransformLearningObjectInfo<T>(ElvaRiaVideo.CV_LearningObjectFilesRow row) where T : ClkPackage.LearningObject, new()
        {
            if (row == null)
                return null;
            return new T
            {
                ID = row.ID,
                RecordID = row.LearningObjectID,
                Extension = row.FileExtension,
                Size = row.FileSize * 1024L,
                Permission = row.PermissionValue,
            };
        }

        public static T TransformPodcastEpisodeInfo<T>(ElvaRiaVideo.CV_PodcastEpisodesRow row) where T : ClkPackage.PodcastEpisode, new()
        {
            if (row == null)
                return null;
            return new T
            {
                ID = row.ID,
                RecordID = row.VideoID,
                Title = row.Title,
                Path = row.SourceURL,
                Permission = row.PermissionValue,
            };
        }

        /// <summary>
        /// A resource row keeps its file's extension in Filename.
        /// </summary>
        public static T TransformResourceInfo<T>(ElvaRiaVideo.CV_ResourcesRow row) where T : ClkPackage.Resource, new()
        {
            if (row == null)
                return null;
            return new T
            {
                ID = row.ID,
                RecordID = row.VideoID,
                Number = row.ResourceOrder,
                Title = row.ResourceTitle,
                Extension = row.Filename,
                Size = row.FileSize * 1024L,
                Permission = row.PermissionValue,
                Checksum = row.Checksum,
            };
        }

        /// <summary>
        /// The chapter's subtitle: binaryDirPath + Subtitles\ + chapter ID + ".srt" (binaryDirPath
        /// ends with a separator). Size is the file's, 0 while it is missing.
        /// </summary>
        public static ClkPackage.ChapterSubtitle GetChapterSubtitleInfo(string binaryDirPath, ClkPackage.Chapter chapter)
        {
            string path = string.Format("{0}{1}{2}{3}", binaryDirPath, @"Subtitles\", chapter.ID, ".srt");
            var subtitle = new ClkPackage.ChapterSubtitle { Chapter = chapter, Path = path };
            if (File.Exists(path))
                subtitle.Size = new FileInfo(path).Length;
            return subtitle;
        }

        /// <summary>
        /// The cell as text; false (and null) when the row has no such column or the cell is NULL.
        /// </summary>
        public static bool TryToGetStringValue(DataRow row, string column, out string value)
        {
            value = null;
            if (row == null || !row.Table.Columns.Contains(column) || row.IsNull(column))
                return false;
            value = Convert.ToString(row[column], System.Globalization.CultureInfo.InvariantCulture);
            return true;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Holds the whole library in an ElvaRiaVideo and loads records from it.
    /// </summary>
    public class CvdbReaderFromDataSet : ICvdbReader, IDisposable
    {
        private bool ownsRawData;

        public CvdbReaderFromDataSet()
        {
        }

        /// <summary>
        /// The library's data folder, ending with a separator (Files\, Audio\, ... lie in it).
        /// </summary>
        public string BinaryDirPath { get; set; }

        public string LocalCacheDirPath { get; set; }

        public ElvaRiaVideo RawData { get; private set; }

        /// <summary>
        /// The database the content was loaded from, when it was.
        /// </summary>
        protected string LoadedDatabasePath { get; private set; }

        /// <summary>
        /// Loads every table of the library database.
        /// </summary>
        public void LoadLibraryContent(string dbPath)
        {
            ElvaRiaVideo ds = new ElvaRiaVideo() { EnforceConstraints = false };
            try
            {
                using (Database db = new Database(dbPath) { IsReadOnly = true })
                {
                    DataSet set = ds;
                    foreach (DataTable table in ds.Tables)
                        db.Fill(ref set, table.TableName, string.Format("SELECT * FROM {0}", table.TableName));
                }
            }
            catch
            {
                ds.Dispose();
                throw;
            }
            this.SetRawData(ds, true);
            this.LoadedDatabasePath = dbPath;
        }

        /// <summary>
        /// Uses a set that is already loaded (it stays the caller's).
        /// </summary>
        public void LoadLibraryContent(ElvaRiaVideo ds)
        {
            this.SetRawData(ds, false);
            this.LoadedDatabasePath = null;
        }

        private void SetRawData(ElvaRiaVideo ds, bool owned)
        {
            if (this.ownsRawData && this.RawData != null && this.RawData != ds)
                this.RawData.Dispose();
            this.RawData = ds;
            this.ownsRawData = owned;
        }

        /// <summary>
        /// The records of the rows, in row order; rows with an ID of 0 or less, and repeats of an
        /// ID, are left out.
        /// </summary>
        public List<T> GetRecordMainInfo<T>(IEnumerable<ElvaRiaVideo.CV_VideosRow> rows) where T : ICvdbRecord, new()
        {
            var ids = new HashSet<int>();
            var records = new List<T>();
            foreach (var row in rows)
            {
                T record = new T();
                CvdbReader.LoadCvDbRecordMainInfo(row, record);
                if (record.ID > 0 && ids.Add(record.ID))
                    records.Add(record);
            }
            return records;
        }

        /// <summary>
        /// Loads the record and, by its type, its files: chapters (Files\), audio (Audio\), images
        /// (Images\) or learning objects (LearningObjects\), podcast episodes; then resources
        /// (Resources\) and tags (by title) for every type, and last the cached copies. Files are
        /// numbered from 1 in their stored order and named ID + extension. Without a row of that ID
        /// the record keeps what it held.
        /// </summary>
        public virtual void LoadRecordInfo(int id, ClkPackage clkPkg)
        {
            ElvaRiaVideo ds = this.RawData;
            string binaryDirPath = this.BinaryDirPath;

            var recordRow = ds.CV_Videos.FirstOrDefault(r => r.ID == id);
            if (recordRow != null)
                CvdbReader.LoadCvDbRecordMainInfo(recordRow, clkPkg);
            if (this.LoadedDatabasePath != null)
                clkPkg.DatabasePath = this.LoadedDatabasePath;

            if (clkPkg.CategoryID > 0)
                clkPkg.Category = CvdbReader.GetCategoryInfo<CvCategory>(ds, clkPkg.CategoryID, true);
            if (!string.IsNullOrEmpty(clkPkg.CoverImageFileName))
                clkPkg.CoverImage = new ClkPackage.AttachedFile
                {
                    Record = clkPkg,
                    RecordID = clkPkg.ID,
                    Path = string.Format("{0}{1}{2}", binaryDirPath, @"CoverImages\", clkPkg.CoverImageFileName),
                    Title = Path.GetFileNameWithoutExtension(clkPkg.CoverImageFileName),
                    Extension = Path.GetExtension(clkPkg.CoverImageFileName),
                };
            if (clkPkg.SeriesID > 0)
                clkPkg.Series = CvdbReader.TransformSeriesInfo<CvSeries>(ds.CV_Series.FirstOrDefault(s => s.ID == clkPkg.SeriesID));

            clkPkg.Chapters.Clear();
            clkPkg.Audios.Clear();
            clkPkg.Images.Clear();
            clkPkg.LearningObjects.Clear();
            clkPkg.PodcastEpisodes.Clear();
            clkPkg.Resources.Clear();
            clkPkg.Tags.Clear();

            switch (clkPkg.Package_Type)
            {
                case ClkPackage.ObjectType.Video:
                    AddFiles(clkPkg.Chapters, clkPkg, binaryDirPath, @"Files\",
                        ds.CV_VideoChapters.Where(r => r.VideoID == id).OrderBy(r => r.ChapterNumber).ThenBy(r => r.ID)
                            .Select(CvdbReader.TransformVideoChapterInfo<ClkPackage.Chapter>));
                    foreach (var chapter in clkPkg.Chapters.Where(c => c.SubtitleAvailable))
                        chapter.SubtitleFile = CvdbReader.GetChapterSubtitleInfo(binaryDirPath, chapter);
                    break;
                case ClkPackage.ObjectType.Audio:
                    AddFiles(clkPkg.Audios, clkPkg, binaryDirPath, @"Audio\",
                        ds.CV_AudioChapters.Where(r => r.AudioID == id).OrderBy(r => r.ChapterNumber).ThenBy(r => r.ID)
                            .Select(CvdbReader.TransformAudioChapterInfo<ClkPackage.Audio>));
                    break;
                case ClkPackage.ObjectType.Image:
                    AddFiles(clkPkg.Images, clkPkg, binaryDirPath, @"Images\",
                        ds.CV_ImageFiles.Where(r => r.ImageID == id).OrderBy(r => r.ImageNumber).ThenBy(r => r.ID)
                            .Select(CvdbReader.TransformImageCollectionInfo<ClkPackage.Image>));
                    break;
                case ClkPackage.ObjectType.LearningObject:
                    AddFiles(clkPkg.LearningObjects, clkPkg, binaryDirPath, @"LearningObjects\",
                        ds.CV_LearningObjectFiles.Where(r => r.LearningObjectID == id).OrderBy(r => r.ID)
                            .Select(CvdbReader.TransformLearningObjectInfo<ClkPackage.LearningObject>));
                    break;
                case ClkPackage.ObjectType.Podcast:
                    AddFiles(clkPkg.PodcastEpisodes, clkPkg, null, null,
                        ds.CV_PodcastEpisodes.Where(r => r.VideoID == id).OrderBy(r => r.ID)
                            .Select(CvdbReader.TransformPodcastEpisodeInfo<ClkPackage.PodcastEpisode>));
                    break;
            }

            AddFiles(clkPkg.Resources, clkPkg, binaryDirPath, @"Resources\",
                ds.CV_Resources.Where(r => r.VideoID == id).OrderBy(r => r.ResourceOrder).ThenBy(r => r.ID)
                    .Select(CvdbReader.TransformResourceInfo<ClkPackage.Resource>));

            clkPkg.Tags.AddRange(from tagRow in ds.CV_Tags
                                 join mapRow in ds.CV_TagMaps on tagRow.ID equals mapRow.TagID
                                 where mapRow.VideoID == id
                                 orderby tagRow.TagTitle
                                 select CvdbReader.TransformTagInfo<CvTag>(tagRow));

            if (ClkPackage.AttachedFile.GetMissingFileInfo)
                clkPkg.FillFileInfo(false);

            if (clkPkg.ContentCacheRequired)
            {
                using (var cacheReader = new CvCache.CvdbCacheReader(binaryDirPath) { LocalCacheDataPath = this.LocalCacheDirPath })
                {
                    cacheReader.FillCachedData(clkPkg);
                }
            }
        }

        /// <summary>
        /// Adds the files in order, numbered from 1, each at binaryDir + folder + ID + extension
        /// (a podcast episode keeps its URL).
        /// </summary>
        private static void AddFiles<T>(List<T> list, ClkPackage clkPkg, string binaryDirPath, string folder, IEnumerable<T> files)
            where T : ClkPackage.AttachedFile
        {
            int number = 1;
            foreach (T file in files)
            {
                file.Record = clkPkg;
                if (folder != null)
                    file.Path = string.Format("{0}{1}{2}{3}", binaryDirPath, folder, file.ID, file.Extension);
                file.Number = number++;
                list.Add(file);
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
                this.SetRawData(null, false);
        }
    }

    /// <summary>
    /// The library data source under the name 003 hands to ClkPackage.ReadLibraryRecord.
    /// </summary>
    public class CvLibraryDataSource : CvdbReaderFromDataSet
    {
    }
}
