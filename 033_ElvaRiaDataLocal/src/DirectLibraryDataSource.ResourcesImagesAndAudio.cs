/*
 * Keeps resource, image-file and audio-chapter rows in step between the database file at
 * DatabaseFilePath and the in-memory typed dataset dsLib. Each public write opens a short-lived
 * Database, runs SQL or a dataset update through its OleDbConnection, disposes it, and then
 * applies the same change to dsLib so later cache reads agree without a reload. Loads for one
 * record first drop that record's cached rows, then fill them again through a join on
 * CV_Categories and CV_Videos. The cache-only queries (title-changed checks, sort checks, counts)
 * see only what has been loaded into dsLib.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.ComponentModel;
using System.Data.OleDb;
using System.Data.SqlClient;
using ElvaRia.Data;
using ElvaRiaPackageUtil;

namespace ElvaRia.Data.Local
{
    public partial class DirectLibraryDataSource : IDisposable, IServiceProvider, INotifyPropertyChanged, ILibraryDataSource, ICvdbReader
    {
        /// <summary>
        /// Inserts one resource row and returns its ID, then pulls that row into dsLib. The row is
        /// built in a throwaway ElvaRiaVideo with constraints off, so it is the only row the update
        /// sends. Size is given in bytes but stored in whole kilobytes by integer division: 5000
        /// bytes becomes 4, and anything under 1024 becomes 0. The extension is stored in the
        /// Filename column.
        /// </summary>
        public int AddResource(int recordId, int number, string title, string extension, long size, int permission, string checksum)
        {

            Database db = new Database { DataSource = DatabaseFilePath };
            using (db)
            {
                ElvaRiaVideo ds = new ElvaRiaVideo { EnforceConstraints = false };
                using (ds)
                {
                    ElvaRiaVideo.CV_ResourcesRow r = ds.CV_Resources.NewCV_ResourcesRow();
                    r.VideoID = recordId;
                    r.Checksum = checksum;
                    r.Filename = extension;
                    r.FileSize = (int)(size / 1024);
                    r.PermissionValue = permission;
                    r.ResourceOrder = number;
                    r.ResourceTitle = title;
                    ds.CV_Resources.AddCV_ResourcesRow(r);
                    var t = (DataSet)ds;
                    db.Update(ref t, ds.CV_Resources.TableName);
                    // The ID is read from the row after Database.Update has run, and the same
                    // connection is used to reload just that row into dsLib.
                    int id = r.ID;
                    OleDbConnection conn = db.DataConnection;
                    LoadResourceTableItem(conn, id);
                    return id;               
                }
            }
        }

        /// <summary>
        /// Replaces the cached resources of one record with what the database holds now. Removal
        /// comes first, so rows deleted from the database since the last load do not linger in
        /// dsLib.
        /// </summary>
        public void LoadResource(int recordId)
        {
            Database db = new Database { IsReadOnly = true, DataSource = DatabaseFilePath };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                RemoveResourceTable(recordId);
                LoadResourceTable(conn, recordId);
            }
        }

        public void LoadResourceItem(int id)
        {
            Database db = new Database { IsReadOnly = true, DataSource = DatabaseFilePath };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                LoadResourceTableItem(conn, id);
            }
        }

        /// <summary>
        /// Writes the new title to the database first, and updates the cached row only after the
        /// connection is disposed. An ID that is not cached is still updated in the database.
        /// </summary>
        public void UpdateResourceTitle(int id, string title)
        {
            Database db = new Database { DataSource = DatabaseFilePath };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                UpdateResourceTitle(conn, id, title);
            }
            UpdateResourceTitleInCache(id, title);
        }


        /// <summary>
        /// Compares against the cache only, so a resource that was never loaded reports false, not
        /// true.
        /// </summary>
        public bool IsResourceTitleChanged(int id, string title)
        {
            ElvaRiaVideo.CV_ResourcesRow row = dsLib.CV_Resources.Where(r=>r.ID == id).FirstOrDefault();
            return row !=null && row.ResourceTitle !=title;
        }

        /// <summary>
        /// Deletes the resource from the database, along with its CV_LessonContent links, before
        /// dropping it from dsLib.
        /// </summary>
        public void RemoveResource(int resourceId)
        {
            Database db = new Database { DataSource = DatabaseFilePath };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                RemoveResource(conn, resourceId);
            }
            RemoveResourceInCache(resourceId);
        }

        /// <summary>
        /// Renumbers in the database from the cached order, then applies the same numbering to the
        /// cache. Both passes sort by ResourceOrder then ID, so they give each row the same number.
        /// The record's resources must already be loaded, or nothing is renumbered.
        /// </summary>
        public void SortResourceOrder(int recordId)
        {
            Database db = new Database { DataSource = DatabaseFilePath };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                SortResourceOrder(conn, recordId);
            }
            SortResourceOrderInCache(recordId);
        }


        /// <summary>
        /// Returns true unless the cached resources of the record are numbered exactly 1, 2, 3 in
        /// sort order. Orders 1, 2, 4 fail at the third row, which expects 3. Duplicates 1, 1 fail
        /// at the second row, which expects 2. A record with no cached rows returns false.
        /// </summary>
        public bool DoesNeedToSortResourceOrder(int recordId)
        {
            var enumerable = from resourceRow in dsLib.CV_Resources
                             where
                             resourceRow.VideoID == recordId
                             orderby resourceRow.ResourceOrder, resourceRow.ID
                             select resourceRow;
            int order = 1;
            foreach (ElvaRiaVideo.CV_ResourcesRow resourceRow in enumerable)
            {
                if (resourceRow.ResourceOrder != order) return true;
                order++;
            }
            return false;

        }

        /// <summary>
        /// Empties the whole cached resource table for every record.
        /// </summary>
        private void RemoveResourceTable()
        {
            this.dsLib.CV_Resources.Clear();
        }
        /// <summary>
        /// Marks the record's cached rows deleted, then AcceptChanges detaches them. AcceptChanges
        /// runs on the whole dsLib, so it also commits pending edits in every other table.
        /// </summary>
        private void RemoveResourceTable(int recordId)
        {
            var enumerable = from resourceRow in dsLib.CV_Resources
                             where
                             resourceRow.VideoID == recordId
                             select resourceRow;
            foreach (ElvaRiaVideo.CV_ResourcesRow resourceRow in enumerable)
            {
                resourceRow.Delete();
            }
            this.dsLib.AcceptChanges();
        }
        /// <summary>
        /// The inner join loads only resources whose video exists and belongs to an existing
        /// category; orphaned rows stay out of dsLib.
        /// </summary>
        private void LoadResourceTable(OleDbConnection conn)
        {
            string cmdText = "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_Resources c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID;";
            conn.Fill(this.dsLib, this.dsLib.CV_Resources.TableName, cmdText);
        }
        private void LoadResourceTable(OleDbConnection conn, int recordId)
        {
            string cmdText = string.Format(
                "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_Resources c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.VideoID={0};", recordId);
            conn.Fill(dsLib, dsLib.CV_Resources.TableName, cmdText);
        }
        private void LoadResourceTableItem(OleDbConnection conn, int resourceId)
        {
            string cmdText = string.Format(
                "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_Resources c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.ID={0};", resourceId);
            conn.Fill(dsLib, dsLib.CV_Resources.TableName, cmdText);

        }
        /// <summary>
        /// Both deletes are handed to ExecuteNonQuery as one list. Type=3 limits the
        /// CV_LessonContent delete to links of this kind, so content with the same ID but another
        /// type is kept.
        /// </summary>
        private void RemoveResource(OleDbConnection conn, int resourceId)
        {
            string strSql = null;
            List<string> sqlList = new List<string>();
            strSql = string.Format("DELETE FROM CV_Resources WHERE ID={0};", resourceId);
            sqlList.Add(strSql);
            strSql = string.Format("DELETE FROM CV_LessonContent WHERE ContentID={0} AND Type=3;", resourceId);
            sqlList.Add(strSql);
            conn.ExecuteNonQuery(sqlList);
        }
        /// <summary>
        /// A missing row is skipped, but AcceptChanges on all of dsLib still runs.
        /// </summary>
        private void RemoveResourceInCache(int resourceId)
        {
            ElvaRiaVideo.CV_ResourcesRow row = dsLib.CV_Resources.Where(r=>r.ID==resourceId).FirstOrDefault();
            if (row != null) row.Delete();
            dsLib.AcceptChanges();
        }

        /// <summary>
        /// Single quotes in the title are doubled to keep the SQL literal intact, so O'Neil is sent
        /// as O''Neil. The ID is an int, so it needs no quoting.
        /// </summary>
        private void UpdateResourceTitle(OleDbConnection conn, int resourceId, string title)
        {
            string strSql = string.Format(
                "UPDATE CV_Resources SET ResourceTitle='{0}' WHERE ID={1};", title.Replace("'", "''"), resourceId);
            conn.ExecuteNonQuery(strSql);
        }
        /// <summary>
        /// AcceptChanges leaves the row Unchanged, so the cache does not hold the title as a
        /// pending edit.
        /// </summary>
        private void UpdateResourceTitleInCache(int resourceId, string title)
        {
            ElvaRiaVideo.CV_ResourcesRow row = dsLib.CV_Resources.Where(r => r.ID == resourceId).FirstOrDefault();
            if (row != null)
            {
                row.ResourceTitle = title;
                row.AcceptChanges();
            }
        }

        /// <summary>
        /// Sends one UPDATE per cached row of the record. Cached orders 2, 2, 5 on IDs 7, 3, 9 sort
        /// as ID 3, ID 7, ID 9, and become 1, 2, 3. An empty record still passes an empty list to
        /// ExecuteNonQuery.
        /// </summary>
        private void SortResourceOrder(OleDbConnection conn, int recordId)
        {
            var enumerable = from resourceRow in dsLib.CV_Resources
                             where
                             resourceRow.VideoID == recordId
                             orderby resourceRow.ResourceOrder, resourceRow.ID
                             select resourceRow;
            int order = 1;
            List<string> sqlList = new List<string>();
            foreach (ElvaRiaVideo.CV_ResourcesRow resourceRow in enumerable)
            {
                string strSql = string.Format("UPDATE CV_Resources SET ResourceOrder={0} WHERE ID={1};", order, resourceRow.ID);
                order++;
                sqlList.Add(strSql);
            }
            conn.ExecuteNonQuery(sqlList);
        }
        /// <summary>
        /// orderby buffers and sorts before the loop starts, so changing ResourceOrder inside the
        /// loop does not reorder the rows still to come. Each row is accepted at once so the new
        /// number is not left as a pending edit.
        /// </summary>
        private void SortResourceOrderInCache(int recordId)
        {
            var enumerable = from resourceRow in dsLib.CV_Resources
                             where
                             resourceRow.VideoID == recordId
                             orderby resourceRow.ResourceOrder, resourceRow.ID
                             select resourceRow;
            int order = 1;
            foreach (ElvaRiaVideo.CV_ResourcesRow resourceRow in enumerable)
            {
                resourceRow.ResourceOrder = order++;
                resourceRow.AcceptChanges();
            }
        }
        /// <summary>
        /// Same order as the resource title update: the database first, then the cached ImageTitle.
        /// </summary>
        public void UpdateImageFileTitle(int id, string title)
        {
            Database db = new Database { DataSource = DatabaseFilePath };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                UpdateImageFileTitle(conn, id, title);
            }
            UpdateImageFileTitleInCache(id, title);
        }

        /// <summary>
        /// Only cached rows are compared; an uncached ID gives false.
        /// </summary>
        public bool IsImageFileTitleChanged(int id, string title)
        {
            ElvaRiaVideo.CV_ImageFilesRow row = dsLib.CV_ImageFiles.Where(c => c.ID == id).FirstOrDefault();
            return row != null && row.ImageTitle != title;
        }

        /// <summary>
        /// Reloads the image files whose ImageID matches recordId, after dropping the cached ones,
        /// so stale rows are not kept.
        /// </summary>
        public void LoadImageFile(int recordId)
        {
            Database db = new Database { IsReadOnly = true, DataSource = DatabaseFilePath };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                RemoveImageFileTable(recordId);
                LoadImageFileTable(conn, recordId);
            }
        }

        /// <summary>
        /// Removes the row from dsLib only; no database statement is run here.
        /// </summary>
        public void RemoveImageFile(int id)
        {
            RemoveImageFileTableItem(id);
        }


        /// <summary>
        /// Counts cached CV_Videos rows of the PicVideo link type, not rows in CV_ImageFiles.
        /// </summary>
        public int CountImages()
        {
            return dsLib.CV_Videos.Count(l => l.ObjectTypeID == (int)VideoLinkType.PicVideo);
        }

        private void RemoveImageFileTable()
        {
            this.dsLib.CV_ImageFiles.Clear();
        }
        /// <summary>
        /// Image files are matched on ImageID, the parent column joined to CV_Videos.ID. The whole
        /// dataset is then accepted, as in the resource version.
        /// </summary>
        private void RemoveImageFileTable(int recordId)
        {
            var enumerable = from audioRow in dsLib.CV_ImageFiles
                             where
                             audioRow.ImageID == recordId
                             select audioRow;
            foreach (ElvaRiaVideo.CV_ImageFilesRow audioRow in enumerable)
            {
                audioRow.Delete();
            }
            this.dsLib.AcceptChanges();
        }
        /// <summary>
        /// An unknown ID leaves the table untouched, apart from the dataset-wide AcceptChanges.
        /// </summary>
        private void RemoveImageFileTableItem(int id)
        {
            ElvaRiaVideo.CV_ImageFilesRow row = dsLib.CV_ImageFiles.Where(c => c.ID == id).FirstOrDefault();
            if (row != null) row.Delete();
            dsLib.AcceptChanges();
        }
        /// <summary>
        /// Joins on c.ImageID, so only image files whose parent video and category exist are
        /// loaded.
        /// </summary>
        private void LoadImageFileTable(OleDbConnection conn)
        {
            string cmdText = "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_ImageFiles c WHERE a.ID=b.CategoryID AND b.ID=c.ImageID;";
            conn.Fill(dsLib, dsLib.CV_ImageFiles.TableName, cmdText);
        }
        private void LoadImageFileTable(OleDbConnection conn, int recordId)
        {
            string cmdText = string.Format(
                "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_ImageFiles c WHERE a.ID=b.CategoryID AND b.ID=c.ImageID AND c.ImageID={0};", recordId);
            conn.Fill(dsLib, dsLib.CV_ImageFiles.TableName, cmdText);
        }
        /// <summary>
        /// Despite the parameter name, this matches the image file's own ID column.
        /// </summary>
        private void LoadImageFileTableItem(OleDbConnection conn, int chapterId)
        {
            string cmdText = string.Format(
                "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_ImageFiles c WHERE a.ID=b.CategoryID AND b.ID=c.ImageID AND c.ID={0};", chapterId);
            conn.Fill(dsLib, dsLib.CV_ImageFiles.TableName, cmdText);
        }
        /// <summary>
        /// Quotes are doubled the same way as for resource titles.
        /// </summary>
        private void UpdateImageFileTitle(OleDbConnection conn, int id, string title)
        {
            string strSql = string.Format("UPDATE CV_ImageFiles SET ImageTitle='{0}' WHERE ID={1};", title.Replace("'", "''"), id);
            conn.ExecuteNonQuery(strSql);
        }
        private void UpdateImageFileTitleInCache(int id, string title)
        {
            ElvaRiaVideo.CV_ImageFilesRow row = dsLib.CV_ImageFiles.Where(c => c.ID == id).FirstOrDefault();
            if (row != null)
            {
                row.ImageTitle = title;
                row.AcceptChanges();
            }
        }

        /// <summary>
        /// Same insert-then-reload pattern as AddResource, for an audio chapter under parentId.
        /// Size is again stored in whole kilobytes, and fileStatus defaults to 0 when left out.
        /// </summary>
        public int AddAudioChapter(int parentId, int number, int time, string title, string extension, long size, int permission, string checksum, int fileStatus=0)
        {
            Database db = new Database { DataSource = DatabaseFilePath };
            using (db)
            {
                ElvaRiaVideo ds = new ElvaRiaVideo { EnforceConstraints = false };
                using (ds)
                {
                    ElvaRiaVideo.CV_AudioChaptersRow c = ds.CV_AudioChapters.NewCV_AudioChaptersRow();
                    c.AudioID = parentId;
                    c.ChapterNumber = number;
                    c.ChapterTime = time;
                    c.ChapterTitle = title;
                    c.FileExtension = extension;
                    c.FileSize = (int)(size / 1024);
                    c.PermissionValue = permission;
                    c.Checksum = checksum;
                    c.FileStatus = fileStatus;
                    ds.CV_AudioChapters.AddCV_AudioChaptersRow(c);
                    var t = (DataSet)ds;
                    db.Update(ref t, ds.CV_AudioChapters.TableName);
                    int id = c.ID;
                    LoadAudioChapterTableItem(db.DataConnection, id);
                    return id;
                }
            }
        }

        /// <summary>
        /// Database first, cache second; an uncached chapter is changed in the database only.
        /// </summary>
        public void UpdateAudioChapterTitle(int id, string title)
        {
            Database db = new Database { DataSource = DatabaseFilePath };
            using (db)
            {
                UpdateAudioChapterTitle(db.DataConnection, id, title);
            }
            UpdateAudioChapterTitleInCache(id, title);
        }

        /// <summary>
        /// Compares ChapterTitle against the cached row; gives false if the chapter is not loaded.
        /// </summary>
        public bool IsAudioChapterTitleChanged(int id, string title)
        {
            ElvaRiaVideo.CV_AudioChaptersRow row = dsLib.CV_AudioChapters.Where(c => c.ID == id).FirstOrDefault();
            return row !=null && row.ChapterTitle != title;
        }

        /// <summary>
        /// Reloads the record's chapters before reading, so the result reflects the database rather
        /// than a stale cache. Distinct uses ordinal string equality, so "mp3" and "MP3" are both
        /// returned.
        /// </summary>
        public List<string> GetAudioChapterExtensions(int recordId)
        {
            LoadAudioChapter(recordId);
            return dsLib.CV_AudioChapters.Where(ac => ac.AudioID == recordId).
                Select(c => c.FileExtension).Distinct().ToList();
        }
        /// <summary>
        /// Drops the cached chapters of this AudioID, then refills them from the database.
        /// </summary>
        public void LoadAudioChapter(int recordId)
        {
            Database db = new Database { IsReadOnly = true, DataSource = DatabaseFilePath };
            using (db)
            {
                OleDbConnection conn = db.DataConnection;
                RemoveAudioChapterTable(recordId);
                LoadAudioChapterTable(conn, recordId);
            }
        }

        /// <summary>
        /// Cache-only removal; the database row is not touched.
        /// </summary>
        public void RemoveAudioChapter(int chapterId)
        {
            RemoveAudioChapterTableItem(chapterId);
        }

        /// <summary>
        /// Counts cached CV_Videos rows of the AudioVideo link type.
        /// </summary>
        public int CountAudios()
        {
            return dsLib.CV_Videos.Count(l=>l.ObjectTypeID == (int)VideoLinkType.AudioVideo);
        }

        private void RemoveAudioChapterTable()
        {
            this.dsLib.CV_AudioChapters.Clear();
        }
        /// <summary>
        /// Matches on AudioID, the chapter's parent, and commits the deletes across all of dsLib.
        /// </summary>
        private void RemoveAudioChapterTable(int recordId)
        {
            var enumerable = from audioRow in dsLib.CV_AudioChapters
                             where
                             audioRow.AudioID == recordId
                             select audioRow;
            foreach (ElvaRiaVideo.CV_AudioChaptersRow audioRow in enumerable)
            {
                audioRow.Delete();
            }
            this.dsLib.AcceptChanges();
        }
        /// <summary>
        /// A chapter ID that is not cached is skipped.
        /// </summary>
        private void RemoveAudioChapterTableItem(int chapterId)
        {
            ElvaRiaVideo.CV_AudioChaptersRow row = dsLib.CV_AudioChapters.Where(c=>c.ID==chapterId).FirstOrDefault();
            if (row != null) row.Delete();
            dsLib.AcceptChanges();
        }
        private void LoadAudioChapterTable(OleDbConnection conn)
        {
            string cmdText = "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_AudioChapters c WHERE a.ID=b.CategoryID AND b.ID=c.AudioID;";
            conn.Fill(dsLib, dsLib.CV_AudioChapters.TableName, cmdText);
        }
        /// <summary>
        /// Loads only the chapters of one parent record, still restricted by the category and video
        /// join.
        /// </summary>
        private void LoadAudioChapterTable(OleDbConnection conn, int recordId)
        {
            string cmdText = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_AudioChapters c WHERE a.ID=b.CategoryID AND b.ID=c.AudioID AND c.AudioID={0};", recordId);
            conn.Fill(dsLib, dsLib.CV_AudioChapters.TableName, cmdText);
        }
        /// <summary>
        /// Used after AddAudioChapter to pull in just the new row by its ID.
        /// </summary>
        private void LoadAudioChapterTableItem(OleDbConnection conn, int chapterId)
        {
            string cmdText = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_AudioChapters c WHERE a.ID=b.CategoryID AND b.ID=c.AudioID AND c.ID={0};", chapterId);
            conn.Fill(dsLib, dsLib.CV_AudioChapters.TableName, cmdText);
        }
        /// <summary>
        /// The title goes through the same quote doubling as the other title updates.
        /// </summary>
        private void UpdateAudioChapterTitle(OleDbConnection conn, int id, string title)
        {
            string strSql = string.Format("UPDATE CV_AudioChapters SET ChapterTitle='{0}' WHERE ID={1};", title.Replace("'", "''"), id);
            conn.ExecuteNonQuery(strSql);
        }
        /// <summary>
        /// Accepting the row keeps the cached title from showing as a pending change.
        /// </summary>
        private void UpdateAudioChapterTitleInCache(int id, string title)
        {
            ElvaRiaVideo.CV_AudioChaptersRow row = dsLib.CV_AudioChapters.Where(c => c.ID == id).FirstOrDefault();
            if (row != null)
            {
                row.ChapterTitle = title;
                row.AcceptChanges();
            }
        }
    }
}
