using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using ElvaRiaPackageUtil.CvReader;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// Writes records to the library database. The rows written are also put into the loaded
    /// library set (raw) that a caller hands in, so its in-memory copy matches the database.
    /// </summary>
    public class CvdbWriter : IDisposable
    {
        private readonly string databasePath;

        public CvdbWriter(string dbPath)
        {
            this.databasePath = dbPath;
        }

        /// <summary>
        /// When set, an update that finds its row changed or gone is let pass; otherwise it throws
        /// DBConcurrencyException.
        /// </summary>
        public bool AcceptConcurrencyIssue { get; set; }

        /// <summary>
        /// The library's data folder (CoverImages\ and the media folders lie in it).
        /// </summary>
        public string BinaryDataPath { get; set; }

        /// <summary>
        /// Inserts the record with its series (when it has only a name), its chapters, audio
        /// chapters, resources and tags, copies its cover image into CoverImages\, and sets the
        /// IDs (and extensions) the rows got on the package and its files.
        /// </summary>
        public void AddRecordToLibrary(ClkPackage clkPkg, ElvaRiaVideo raw)
        {
            using (Database db = new Database(this.databasePath))
            using (ElvaRiaVideo work = new ElvaRiaVideo() { EnforceConstraints = false })
            {
                DataSet set = work;

                if (clkPkg.SeriesID <= 0 && clkPkg.Series != null && !string.IsNullOrEmpty(clkPkg.Series.Name))
                {
                    var seriesRow = work.CV_Series.NewCV_SeriesRow();
                    seriesRow.SeriesTitle = clkPkg.Series.Name;
                    work.CV_Series.AddCV_SeriesRow(seriesRow);
                    db.Update(ref set, work.CV_Series.TableName);
                    clkPkg.SeriesID = clkPkg.Series.ID = seriesRow.ID;
                }

                if (clkPkg.CoverImage != null && !string.IsNullOrEmpty(clkPkg.CoverImage.Path) && File.Exists(clkPkg.CoverImage.Path))
                {
                    string coverName = Guid.NewGuid().ToString("N") + Path.GetExtension(clkPkg.CoverImage.Path);
                    string coverPath = string.Format("{0}{1}{2}", this.BinaryDataPath, @"CoverImages\", coverName);
                    CvTempFileController.CreateDirectoryIfNotExists(Path.GetDirectoryName(coverPath));
                    File.Copy(clkPkg.CoverImage.Path, coverPath, true);
                    clkPkg.CoverImageFileName = coverName;
                    clkPkg.CoverImage.Path = coverPath;
                }

                var videoRow = work.CV_Videos.NewCV_VideosRow();
                SetRecordRow(videoRow, clkPkg);
                work.CV_Videos.AddCV_VideosRow(videoRow);
                db.Update(ref set, work.CV_Videos.TableName);
                clkPkg.ID = videoRow.ID;

                int number = 1;
                var chapterRows = new List<KeyValuePair<ClkPackage.Chapter, ElvaRiaVideo.CV_VideoChaptersRow>>();
                foreach (var chapter in clkPkg.Chapters)
                {
                    var row = work.CV_VideoChapters.NewCV_VideoChaptersRow();
                    row.VideoID = clkPkg.ID;
                    row.ChapterNumber = chapter.Number > 0 ? chapter.Number : number;
                    row.ChapterTime = chapter.Time;
                    row.ChapterTitle = chapter.Title;
                    row.FileExtension = chapter.Extension = GetExtension(chapter);
                    row.FileSize = GetSize(chapter) / 1024;
                    row.FileStatus = chapter.FileStatus;
                    row.PermissionValue = chapter.Permission;
                    row.SubtitleAvailable = chapter.SubtitleAvailable ? 1 : 0;
                    row.Checksum = chapter.Checksum;
                    work.CV_VideoChapters.AddCV_VideoChaptersRow(row);
                    chapterRows.Add(new KeyValuePair<ClkPackage.Chapter, ElvaRiaVideo.CV_VideoChaptersRow>(chapter, row));
                    number++;
                }
                db.Update(ref set, work.CV_VideoChapters.TableName);
                chapterRows.ForEach(p => SetFileIds(p.Key, p.Value.ID, clkPkg));

                number = 1;
                var audioRows = new List<KeyValuePair<ClkPackage.Audio, ElvaRiaVideo.CV_AudioChaptersRow>>();
                foreach (var audio in clkPkg.Audios)
                {
                    var row = work.CV_AudioChapters.NewCV_AudioChaptersRow();
                    row.AudioID = clkPkg.ID;
                    row.ChapterNumber = audio.Number > 0 ? audio.Number : number;
                    row.ChapterTime = audio.Time;
                    row.ChapterTitle = audio.Title;
                    row.FileExtension = audio.Extension = GetExtension(audio);
                    row.FileSize = GetSize(audio) / 1024;
                    row.FileStatus = audio.FileStatus;
                    row.PermissionValue = audio.Permission;
                    row.Checksum = audio.Checksum;
                    work.CV_AudioChapters.AddCV_AudioChaptersRow(row);
                    audioRows.Add(new KeyValuePair<ClkPackage.Audio, ElvaRiaVideo.CV_AudioChaptersRow>(audio, row));
                    number++;
                }
                db.Update(ref set, work.CV_AudioChapters.TableName);
                audioRows.ForEach(p => SetFileIds(p.Key, p.Value.ID, clkPkg));

                number = 1;
                var resourceRows = new List<KeyValuePair<ClkPackage.Resource, ElvaRiaVideo.CV_ResourcesRow>>();
                foreach (var resource in clkPkg.Resources)
                {
                    var row = work.CV_Resources.NewCV_ResourcesRow();
                    row.VideoID = clkPkg.ID;
                    row.ResourceOrder = resource.Number > 0 ? resource.Number : number;
                    row.ResourceTitle = resource.Title;
                    row.Filename = resource.Extension = GetExtension(resource);
                    row.FileSize = GetSize(resource) / 1024;
                    row.PermissionValue = resource.Permission;
                    row.Checksum = resource.Checksum;
                    work.CV_Resources.AddCV_ResourcesRow(row);
                    resourceRows.Add(new KeyValuePair<ClkPackage.Resource, ElvaRiaVideo.CV_ResourcesRow>(resource, row));
                    number++;
                }
                db.Update(ref set, work.CV_Resources.TableName);
                resourceRows.ForEach(p => SetFileIds(p.Key, p.Value.ID, clkPkg));

                this.AddTags(db, work, clkPkg, raw);

                if (raw != null)
                {
                    foreach (DataTable table in work.Tables)
                        foreach (DataRow row in table.Rows)
                            raw.Tables[table.TableName].ImportRow(row);
                }
            }
        }

        private void AddTags(Database db, ElvaRiaVideo work, ClkPackage clkPkg, ElvaRiaVideo raw)
        {
            DataSet set = work;
            var newTags = new List<KeyValuePair<CvTag, ElvaRiaVideo.CV_TagsRow>>();
            foreach (CvTag tag in clkPkg.Tags.Where(t => t.ID <= 0 && !string.IsNullOrEmpty(t.Name)))
            {
                var known = raw == null ? null : raw.CV_Tags.FirstOrDefault(r => string.Compare(r.TagTitle, tag.Name, true) == 0);
                if (known != null)
                {
                    tag.ID = known.ID;
                    continue;
                }
                var row = work.CV_Tags.NewCV_TagsRow();
                row.TagTitle = tag.Name;
                work.CV_Tags.AddCV_TagsRow(row);
                newTags.Add(new KeyValuePair<CvTag, ElvaRiaVideo.CV_TagsRow>(tag, row));
            }
            db.Update(ref set, work.CV_Tags.TableName);
            newTags.ForEach(p => p.Key.ID = p.Value.ID);

            foreach (int tagId in clkPkg.Tags.Where(t => t.ID > 0).Select(t => t.ID).Distinct())
            {
                var map = work.CV_TagMaps.NewCV_TagMapsRow();
                map.VideoID = clkPkg.ID;
                map.TagID = tagId;
                work.CV_TagMaps.AddCV_TagMapsRow(map);
            }
            db.Update(ref set, work.CV_TagMaps.TableName);
        }

        private static void SetFileIds(ClkPackage.AttachedFile file, int id, ClkPackage clkPkg)
        {
            file.ID = id;
            file.RecordID = clkPkg.ID;
            file.Record = clkPkg;
        }

        private static string GetExtension(ClkPackage.AttachedFile file)
        {
            return !string.IsNullOrEmpty(file.Extension) ? file.Extension : Path.GetExtension(file.Path ?? string.Empty);
        }

        private static long GetSize(ClkPackage.AttachedFile file)
        {
            if (file.Size > 0)
                return file.Size;
            return !string.IsNullOrEmpty(file.Path) && File.Exists(file.Path) ? new FileInfo(file.Path).Length : 0;
        }

        private static void SetRecordRow(ElvaRiaVideo.CV_VideosRow row, ClkPackage clkPkg)
        {
            row.CategoryID = clkPkg.CategoryID;
            row.SeriesID = clkPkg.SeriesID;
            row.ObjectTypeID = (int)clkPkg.Package_Type;
            row.VideoTitle = clkPkg.Title;
            row.CoverImageFile = clkPkg.CoverImageFileName;
            row.Duration = clkPkg.Duration;
            row.ProdYear = clkPkg.Year;
            row.Producer = clkPkg.Producer;
            row.Publisher = clkPkg.Publisher;
            row.Distributor = clkPkg.Distributor;
            row.Source = clkPkg.Source;
            row.SourceURL = clkPkg.SourceUrl;
            row.ItemCode = clkPkg.Identifier;
            row.Description = clkPkg.Description;
            row.GradeLevel = clkPkg.GradeLevel;
            row.CopyrightNotice = clkPkg.CopyrightNotice;
            row.LocationRef = clkPkg.LocationReference;
            row.LicenseKey = clkPkg.LicenseKey;
            row._Protected = clkPkg.ProtectedValue;
            row.ProtectedKey = clkPkg.ProtectedKey;
            row.Attributes = clkPkg.Attributes;
            row.Exportable = clkPkg.IsExportable ? 1 : 0;
            row.IntendedAudienceValue = clkPkg.IntendedAudienceValue;
            row.AudienceRatingID = clkPkg.AudienceRatingID;
            row.PermissionValue = clkPkg.PermissionValue;
            row.GlobalID = clkPkg.GlobalID;
            row.HomeID = clkPkg.HomeID;
            row.HomeStatus = clkPkg.HomeStatus;
            row.HomeURL = clkPkg.HomeDirectLink;
            row.HomeEmbeddedLink = clkPkg.HomeHtmlLink;
            if (clkPkg.DateBroadcast.HasValue)
                row.BroadcastDateTime = clkPkg.DateBroadcast.Value;
        }

        /// <summary>
        /// Fills in the checksums and sizes the record's media files and resources lack (a video's
        /// chapters, an audio record's audio chapters). Checksums are the MD5 of the plain
        /// content. False when the record cannot be read or written.
        /// </summary>
        public bool RefreshLibraryRecordDetails(int id, ClkPackage.ObjectType mediaType)
        {
            try
            {
                using (ClkPackage clkPkg = new ClkPackage() { ContentCacheRequired = false })
                using (Database db = new Database(this.databasePath))
                {
                    clkPkg.ReadLibraryRecord(true, id, this.databasePath, this.BinaryDataPath);
                    if (clkPkg.ID != id)
                        return false;

                    if (mediaType == ClkPackage.ObjectType.Video)
                        foreach (var chapter in clkPkg.Chapters)
                            this.RefreshFile(db, "CV_VideoChapters", chapter);
                    else if (mediaType == ClkPackage.ObjectType.Audio)
                        foreach (var audio in clkPkg.Audios)
                            this.RefreshFile(db, "CV_AudioChapters", audio);
                    foreach (var resource in clkPkg.Resources)
                        this.RefreshFile(db, "CV_Resources", resource);
                }
                return true;
            }
            catch (Exception ex)
            {
                Log.LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Cannot refresh the details of the record {0}.", id), "{0E0B9C2E-7D59-4D8B-A8A1-3C6D1E3F2B41}");
                return false;
            }
        }

        private void RefreshFile(Database db, string table, ClkPackage.AttachedFile file)
        {
            if (!string.IsNullOrEmpty(file.Checksum) || string.IsNullOrEmpty(file.Path) || !File.Exists(file.Path))
                return;
            bool media = file is ClkPackage.Chapter || file is ClkPackage.Audio;
            using (Stream stream = media ? new CvDecryptedFileStream(file.Path) : File.OpenRead(file.Path))
            using (MD5 md5 = MD5.Create())
            {
                file.Checksum = BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", string.Empty);
                file.Size = stream.Length;
            }
            this.Execute(db, true, string.Format("UPDATE {0} SET Checksum=?, FileSize=? WHERE ID=?", table),
                file.Checksum, (int)(file.Size / 1024), file.ID);
        }

        /// <summary>
        /// Sets the FileStatus of every chapter of the record.
        /// </summary>
        public void UpdateChapterFileStatus(int id, int status)
        {
            using (Database db = new Database(this.databasePath))
            {
                this.Execute(db, false, "UPDATE CV_VideoChapters SET FileStatus=? WHERE VideoID=?", status, id);
            }
        }

        public void UpdateVideoDuration(int id, string duration, ElvaRiaVideo raw)
        {
            using (Database db = new Database(this.databasePath))
            {
                this.Execute(db, true, "UPDATE CV_Videos SET Duration=? WHERE ID=?", duration ?? string.Empty, id);
            }
            var row = raw == null ? null : raw.CV_Videos.FirstOrDefault(r => r.ID == id);
            if (row != null)
            {
                row.Duration = duration;
                row.AcceptChanges();
            }
        }

        /// <summary>
        /// Writes the record's online links and HomeStatus.
        /// </summary>
        public void UpdateVideoSyncStatus(ClkPackage clkPkg, ElvaRiaVideo raw)
        {
            using (Database db = new Database(this.databasePath))
            {
                this.Execute(db, true, "UPDATE CV_Videos SET HomeURL=?, HomeEmbeddedLink=?, HomeStatus=? WHERE ID=?",
                    clkPkg.HomeDirectLink ?? string.Empty, clkPkg.HomeHtmlLink ?? string.Empty, clkPkg.HomeStatus, clkPkg.ID);
            }
            var row = raw == null ? null : raw.CV_Videos.FirstOrDefault(r => r.ID == clkPkg.ID);
            if (row != null)
            {
                row.HomeURL = clkPkg.HomeDirectLink;
                row.HomeEmbeddedLink = clkPkg.HomeHtmlLink;
                row.HomeStatus = clkPkg.HomeStatus;
                row.AcceptChanges();
            }
        }

        /// <summary>
        /// Would stamp the record as licensed content. No stamp is made: the content licence
        /// scheme is not part of this library, so the call is refused.
        /// </summary>
        public void UpdateElvaRiaLicenseDetails(int id)
        {
            throw new NotSupportedException(string.Format("The record {0} cannot be stamped as licensed content: no content licence is issued here.", id));
        }

        private int Execute(Database db, bool oneRow, string sql, params object[] values)
        {
            OleDbConnection conn = db.DataConnection;
            int affected;
            try
            {
                conn.Open();
                using (OleDbCommand command = new OleDbCommand(sql, conn))
                {
                    foreach (object value in values)
                        command.Parameters.AddWithValue("?", value);
                    affected = command.ExecuteNonQuery();
                }
            }
            finally
            {
                conn.Close();
            }
            if (oneRow && affected == 0 && !this.AcceptConcurrencyIssue)
                throw new DBConcurrencyException("No row was written: the record was changed or removed meanwhile.");
            return affected;
        }

        public void Dispose()
        {
        }
    }
}
