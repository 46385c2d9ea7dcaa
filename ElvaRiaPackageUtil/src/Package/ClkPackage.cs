using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRiaPackageUtil.CvReader;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// One library record with its files: read from the library (ReadLibraryRecord) or from a .clk
    /// package file (ReadClk, layout in ClkFormat).
    /// </summary>
    public partial class ClkPackage : CvdbRecord, IDisposable
    {
        /// <summary>
        /// CV_Videos.ObjectTypeID. The synonyms share a value: ScreenMedia and ScreenAudio are the
        /// video and audio records that ElvaRia Online syncs (ObjectTypeID 1 and 3), Interactive is
        /// the learning object (042 reads its learning object files), and the MTObject_ names are
        /// 048's (its interactivity rows are the podcast episodes: Title and VideoID).
        /// </summary>
        public enum ObjectType
        {
            Unknown = -1,
            None = 0,
            Video = 1,
            Video_SingleFile = 1,
            OT_VIDEO = 1,
            cvRecording = 1,
            ScreenMedia = 1,
            Audio = 3,
            AudioBundle = 3,
            AuidoCollection = 3,
            OT_AUDIO = 3,
            ScreenAudio = 3,
            MTObject_Audio = 3,
            ImageCollection = 4,
            Images = 4,
            Image = 4,
            MTObject_Image = 4,
            LearningObject = 5,
            Interactive = 5,
            MTObject_LearningObject = 5,
            Podcast = 6,
            MTObject_Interactivity = 6,
            Web_Resource = 7,
            Presentation = 8,
            Background = 9,
            Chapter = 10,
            VideoChapter = 10,
            Audio_Chapter = 11,
        }

        /// <summary>
        /// The HomeStatus a record gets: Existing when it is online (the StatusOnline bit).
        /// </summary>
        public enum HomeStatusByte
        {
            NotAvailable = 0,
            Existing = 1,
        }

        /// <summary>
        /// CV_VideoChapters.FileStatus bits.
        /// </summary>
        public enum ChapterFileStatus
        {
            eFileStatus_Clear = 0,
            eFileStatus_Cached = 1,
        }

        public ClkPackage()
        {
            this.Chapters = new List<Chapter>();
            this.Audios = new List<Audio>();
            this.Images = new List<Image>();
            this.LearningObjects = new List<LearningObject>();
            this.PodcastEpisodes = new List<PodcastEpisode>();
            this.Resources = new List<Resource>();
            this.Tags = new List<CvTag>();
            this.ContentCacheRequired = true;
        }

        public List<Chapter> Chapters { get; private set; }
        public List<Audio> Audios { get; private set; }
        public List<Image> Images { get; private set; }
        public List<LearningObject> LearningObjects { get; private set; }
        public List<PodcastEpisode> PodcastEpisodes { get; private set; }
        public List<Resource> Resources { get; private set; }
        public List<CvTag> Tags { get; private set; }

        public CvSeries Series { get; set; }
        public CvCategory Category { get; set; }
        public AttachedFile CoverImage { get; set; }
        public string Country { get; set; }

        /// <summary>
        /// The library database the record was read from.
        /// </summary>
        public string DatabasePath { get; set; }

        /// <summary>
        /// The .clk file ReadClk read; the files with a Location lie inside it.
        /// </summary>
        public string PackageFilePath { get; private set; }

        /// <summary>
        /// Whether reading the record also looks up the cached copies of its chapters (CvdbCacheReader).
        /// </summary>
        public bool ContentCacheRequired { get; set; }

        /// <summary>
        /// Whether the media files inside the package are encrypted (CvCrypto's scheme).
        /// </summary>
        public bool PackageDataEncrypted { get; set; }

        /// <summary>
        /// Whether the record carries ElvaRia's content licence: its LocationReference is a
        /// positive multiple of ID x 9138 (the check 030 and 033 make). Read only.
        /// </summary>
        public bool LicensedByElvaRia
        {
            get { return this.ID > 0 && this.LocationReference > 0 && this.LocationReference % (this.ID * 9138L) == 0; }
        }

        /// <summary>
        /// The signature of the record as ElvaRia Online holds it: the record fields, its
        /// category, series and tags, and the titles and checksums of its files.
        /// </summary>
        public string MetaValue
        {
            get
            {
                var text = new System.Text.StringBuilder(this.GetMetaText());
                text.Append('|').Append(this.Category == null ? null : this.Category.Title);
                text.Append('|').Append(this.Series == null ? null : this.Series.Name);
                foreach (CvTag tag in this.Tags)
                    text.Append("|t:").Append(tag.Name);
                foreach (AttachedFile file in this.Chapters.Cast<AttachedFile>().Concat(this.Audios).Concat(this.Images)
                    .Concat(this.LearningObjects).Concat(this.Resources))
                    text.Append("|f:").Append(file.Title).Append(':').Append(file.Checksum);
                return Signature(text.ToString());
            }
        }

        /// <summary>
        /// Reads the header of a .clk package: its metadata and the table of its files. With
        /// calculateChecksums, a file whose checksum the header leaves empty gets the MD5 of its
        /// stored bytes.
        /// </summary>
        public void ReadClk(string clkFilePath, bool calculateChecksums)
        {
            using (FileStream stream = new FileStream(clkFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                ClkFormat.Read(stream, this);
            }
            this.PackageFilePath = clkFilePath;
            this.DatabasePath = null;

            if (calculateChecksums)
            {
                foreach (AttachedFile file in this.GetAttachedFiles().Where(f => string.IsNullOrEmpty(f.Checksum)))
                {
                    using (Stream data = file.OpenStoredData())
                    using (var md5 = System.Security.Cryptography.MD5.Create())
                    {
                        file.Checksum = BitConverter.ToString(md5.ComputeHash(data)).Replace("-", string.Empty);
                    }
                }
            }
        }

        /// <summary>
        /// Reads the record through a reader that holds the library (033's data sources,
        /// CvdbReaderFromDataSet).
        /// </summary>
        public void ReadLibraryRecord(int id, ICvdbReader reader)
        {
            this.PackageFilePath = null;
            reader.LoadRecordInfo(id, this);
        }

        public void ReadLibraryRecord(bool readFileInfo, int id, string databaseFilePath, string binaryDirPath)
        {
            this.ReadLibraryRecord(readFileInfo, id, databaseFilePath, binaryDirPath, null);
        }

        /// <summary>
        /// Reads the record from the library database. With readFileInfo the file sizes are taken
        /// from the files themselves rather than from the database's kilobyte counts.
        /// </summary>
        public void ReadLibraryRecord(bool readFileInfo, int id, string databaseFilePath, string binaryDirPath, string localCacheDirPath)
        {
            using (CvdbReaderFromDataSet reader = new CvdbReaderFromDataSet() { BinaryDirPath = binaryDirPath, LocalCacheDirPath = localCacheDirPath })
            {
                reader.LoadLibraryContent(databaseFilePath);
                this.ReadLibraryRecord(id, reader);
            }
            this.DatabasePath = databaseFilePath;
            if (readFileInfo)
                this.FillFileInfo(true);
        }

        internal IEnumerable<AttachedFile> GetAttachedFiles()
        {
            IEnumerable<AttachedFile> files = this.Chapters.Cast<AttachedFile>().Concat(this.Audios).Concat(this.Images)
                .Concat(this.LearningObjects).Concat(this.Resources);
            return this.CoverImage == null ? files : new[] { this.CoverImage }.Concat(files);
        }

        /// <summary>
        /// Takes the sizes of the library files from disk: all of them, or (GetMissingFileInfo)
        /// those the database gives no size.
        /// </summary>
        internal void FillFileInfo(bool all)
        {
            foreach (AttachedFile file in this.GetAttachedFiles())
            {
                if ((all || file.Size <= 0) && file.Location < 0 && !string.IsNullOrEmpty(file.Path) && File.Exists(file.Path))
                    file.Size = new FileInfo(file.Path).Length;
                if (file is Chapter chapter && chapter.SubtitleFile != null && File.Exists(chapter.SubtitleFile.Path ?? string.Empty))
                    chapter.SubtitleFile.Size = new FileInfo(chapter.SubtitleFile.Path).Length;
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }

        #region Nested file types

        /// <summary>
        /// A file of the record. A library file is Path (Location -1); a file inside a .clk package
        /// is the Size bytes at Location of Record's package.
        /// </summary>
        public class AttachedFile : ICvdbChapter
        {
            public AttachedFile()
            {
                this.Location = -1;
            }

            /// <summary>
            /// Whether reading a record takes the size of a file the database gives none from disk.
            /// </summary>
            public static bool GetMissingFileInfo { get; set; } = true;

            public int ID { get; set; }
            public int RecordID { get; set; }
            public int Number { get; set; }
            public string Title { get; set; }
            public string Path { get; set; }
            public string Extension { get; set; }
            public string Checksum { get; set; }
            public long Size { get; set; }
            public long Location { get; set; }
            public int Permission { get; set; }
            public ClkPackage Record { get; set; }

            /// <summary>
            /// The converted copy of the file in the local cache, when there is one.
            /// </summary>
            public AttachedFile CachedData { get; set; }

            /// <summary>
            /// Media files (chapters and audio) are stored encrypted; the others are plain.
            /// </summary>
            protected virtual bool StoredEncrypted { get { return false; } }

            /// <summary>
            /// The file's bytes as stored: the package window, or the library file.
            /// </summary>
            internal Stream OpenStoredData()
            {
                if (this.Location >= 0 && this.Record != null && this.Record.PackageFilePath != null)
                {
                    FileStream package = new FileStream(this.Record.PackageFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    return new ContentMappedStream(package, this.Location, this.Size);
                }
                return new FileStream(this.Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            }

            /// <summary>
            /// Writes the plain bytes of the file to a new temp file and returns its path.
            /// </summary>
            public string Extract()
            {
                bool inPackage = this.Location >= 0 && this.Record != null && this.Record.PackageFilePath != null;
                bool encrypted = this.StoredEncrypted && (!inPackage || this.Record.PackageDataEncrypted);
                string tempFile = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") + (this.Extension ?? ".tmp"));
                using (Stream stored = this.OpenStoredData())
                using (Stream plain = encrypted ? new CvDecryptedFileStream(stored) : stored)
                using (FileStream target = new FileStream(tempFile, FileMode.CreateNew, FileAccess.Write))
                {
                    plain.CopyTo(target);
                }
                return tempFile;
            }
        }

        public class Chapter : AttachedFile
        {
            public int Time { get; set; }
            public int FileStatus { get; set; }
            public bool SubtitleAvailable { get; set; }
            public ChapterSubtitle SubtitleFile { get; set; }
            public AttachedFile Thumbnail { get; set; }
            protected override bool StoredEncrypted { get { return true; } }
        }

        public class Audio : AttachedFile
        {
            public int Time { get; set; }
            public int FileStatus { get; set; }
            protected override bool StoredEncrypted { get { return true; } }
        }

        public class Image : AttachedFile
        {
        }

        public class LearningObject : AttachedFile
        {
        }

        public class Resource : AttachedFile
        {
        }

        public class PodcastEpisode : AttachedFile
        {
        }

        /// <summary>
        /// The .srt subtitle of a chapter (library: Subtitles\chapter ID.srt).
        /// </summary>
        public class ChapterSubtitle
        {
            public Chapter Chapter { get; set; }
            public string Path { get; set; }
            public long Size { get; set; }

            public void CopyTo(string destFilePath)
            {
                File.Copy(this.Path, destFilePath, true);
            }
        }

        #endregion
    }
}
