/*
 * Keeps an in-memory DataSet (dsLib) of videos, video chapters and podcast episodes in step with
 * an OleDb database file. Most public methods open a short-lived Database on DatabaseFilePath,
 * write or read through its connection, then mirror the same change onto the cached rows and call
 * AcceptChanges so the cache does not hold the edit as pending. Loading first deletes the cached
 * rows for a record and then refills them with joined queries, so a reload replaces rather than
 * adds. Chapter renumbering is computed from the cached rows, so that record's chapters must
 * already be loaded.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.OleDb;
using System.Collections.Generic;
using System.Linq;
using ElvaRiaPackageUtil;
namespace ElvaRia.Data.Local
{
	/// <summary>
	/// Fills directly into the DS without intervention of local variable.
	/// </summary>
	public partial class DirectLibraryDataSource : IDisposable, IServiceProvider, INotifyPropertyChanged, ILibraryDataSource, ICvdbReader
	{
		/// <summary>
		/// Changes only the cached row; a missing ID is ignored. AcceptChanges marks the row
		/// Unchanged, so the new value is treated as already saved.
		/// </summary>
		void UpdateRecordHomeStatusInCache(int id, int status)
		{
			ElvaRiaVideo.CV_VideosRow row = dsLib.CV_Videos.FirstOrDefault(r => r.ID == id);
			if (row != null)
			{
				row.HomeStatus = status;
				row.AcceptChanges();
			}
		}

		string GetRecordHomeDirectLink(OleDbConnection conn, int id)
		{
			string sql = string.Format("SELECT HomeURL FROM CV_Videos WHERE ID={0};", id);
			return conn.ExecuteScalar<string>(sql);
		}

		void UpdateRecordHomeDirectLinkInCache(int id, string homeDirectLink)
		{
			ElvaRiaVideo.CV_VideosRow row = dsLib.CV_Videos.FirstOrDefault(r => r.ID == id);
			if (row != null)
			{
				row.HomeURL = homeDirectLink;
				row.AcceptChanges();
			}
		}

		void UpdateRecordLocationRef(OleDbConnection conn, int recordId)
		{
			// The multiplier is (ceil(r*10)+1) for r in [0,1), giving 1 to 11, and the product is
			// taken in long arithmetic. Example: r=0.35 gives ceil(3.5)+1=5, and for recordId 2
			// that is 5*2*8379=83790.
			long curTick = (long)(System.Math.Ceiling(new System.Random().NextDouble() * 10) + 1) * recordId * 8379L; // big enough
			string sql = string.Format("UPDATE CV_Videos SET LocationRef={0} WHERE ID={1};", curTick, recordId);
			conn.ExecuteNonQuery(sql);
		}

		int GetRecordCategory(OleDbConnection conn, int recordId)
		{
			string sql = string.Format("SELECT CategoryID FROM CV_Videos WHERE ID={0};", recordId);
			return conn.ExecuteScalar<int>(sql);
		}

		int GetSingleRecordIdByItemCode(OleDbConnection conn, string itemCode)
		{
			// Single quotes are doubled to keep the literal intact, and null is sent as empty
			// text. When several videos share the code, ORDER BY ID DESC with TOP 1 returns the
			// highest ID.
			string sql = string.Format("SELECT TOP 1 ID FROM CV_Videos WHERE ItemCode='{0}' ORDER BY ID DESC;", (itemCode ?? string.Empty).Replace("'", "''"));
			return conn.ExecuteScalar<int>(sql);
		}

		#region video chpater

		/// <summary>
		/// Uses its own scratch DataSet with constraints off, so the new row can be saved without
		/// the parent video row being present in it.
		/// </summary>
		public int AddVideoChapter(int parentId, int number, int time, string title, string extension, long size, int permission, string checksum, int subtitleAvailable = 0, int fileStatus = 0)
		{
			using (Database db = new Database() { DataSource = this.DatabaseFilePath })
			using (ElvaRiaVideo dsVideo = new ElvaRiaVideo() { EnforceConstraints = false })
			{
				ElvaRiaVideo.CV_VideoChaptersRow userRow = dsVideo.CV_VideoChapters.NewCV_VideoChaptersRow();
				userRow.VideoID = parentId;
				userRow.ChapterNumber = number;
				userRow.ChapterTime = time;
				userRow.ChapterTitle = title;
				userRow.FileExtension = extension;
				// Stored in whole kilobytes by integer division, for example 1536 bytes becomes 1
				// and 1023 becomes 0.
				userRow.FileSize = size / 1024;
				userRow.PermissionValue = permission;
				userRow.Checksum = checksum;
				userRow.SubtitleAvailable = subtitleAvailable;
				// A status of 0 leaves FileStatus unassigned on the new row rather than writing 0.
				if (fileStatus != 0)
				{
					userRow.FileStatus = fileStatus;
				}
				dsVideo.CV_VideoChapters.AddCV_VideoChaptersRow(userRow);

				DataSet ds = dsVideo;
				db.Update(ref ds, dsVideo.CV_VideoChapters.TableName);

				// Read only after Update has pushed the row to the database.
				int currentId = userRow.ID;

				// update to cache
				OleDbConnection conn = db.DataConnection;
				// Pulls the saved chapter into the cache through the category/video join, so it
				// appears there only if its video and that video's category exist.
				this.LoadVideoChapterTableItem(conn, currentId);

				return currentId;
			}
		}

		public void UpdateVideoChapterTitle(int id, string title)
		{
			using (Database db = new Database() { DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				UpdateVideoChapterTitle(conn, id, title);
			}
			// Runs after the connection is disposed and only if the database write did not throw.
			UpdateVideoChapterTitleInCache(id, title);
		}

		public void UpdateVideoChapterSubtitle(int chapterId, bool hasSubtitle)
		{
			using (Database db = new Database() { DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				UpdateVideoChapterSubtitle(conn, chapterId, hasSubtitle);
			}
			UpdateVideoChapterSubtitleInCache(chapterId, hasSubtitle);
		}

		public bool IsVideoChapterTitleChanged(int id, string title)
		{
			ElvaRiaVideo.CV_VideoChaptersRow row = dsLib.CV_VideoChapters.FirstOrDefault(c => c.ID == id);
			// A chapter that is not cached counts as unchanged.
			return (row != null && row.ChapterTitle != title);
		}

		public void LoadVideoChapter(int recordId)
		{
			using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				// Cached rows for the record are removed first so the Fill that follows does not
				// leave stale or doubled rows.
				RemoveVideoChapterTable(recordId);
				LoadVideoChapterTable(conn, recordId);
			}
		}

		public void LoadVideoChapterSingle(int chapterId)
		{
			using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				RemoveVideoChapterTableSingle(chapterId);
				LoadVideoChapterTableSingle(conn, chapterId);
			}
		}

		public void SortVideoChapterOrder(int recordId)
		{
			using (Database db = new Database() { DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				// Both the database and the cache renumber from the same cached order (by
				// ChapterNumber, then ID), so the two end up matching.
				SortVideoChapterOrder(conn, recordId);
			}
			SortVideoChapterOrderInCache(recordId);
		}

		public bool DoesNeedToSortVideoChapterOrder(int recordId)
		{
			// Reports true unless the chapters run exactly 1..n. Example: numbers 1,2,4 fail at
			// the third row (expected 3), and 1,1,2 fail at the second; no chapters gives false.
			var list = from videoRow in dsLib.CV_VideoChapters.Where(videoRow => videoRow.VideoID == recordId).OrderBy(videoRow => videoRow.ChapterNumber).ThenBy(videoRow => videoRow.ID) select videoRow;
			int newOrder = 1;
			foreach (var videoRow in list)
			{
				if (videoRow.ChapterNumber != newOrder)
				{
					return true;
				}
				newOrder++;
			}
			return false;
		}

		/// <summary>
		/// Drops the chapter from the cache only; the database is not touched here.
		/// </summary>
		public void RemoveVideoChapter(int id)
		{
			RemoveVideoChapterTableItem(id);
		}
		#endregion

		#region Byte stream
		public void UpdateVideoChapterCheckSum(ClkPackage clkPkg)
		{
			using (Database db = new Database() { DataSource = this.DatabaseFilePath })
			{
				List<string> sqlLst = new List<string>();
				foreach (ClkPackage.Chapter file in clkPkg.Chapters)
				{
					string sql = string.Format("UPDATE CV_VideoChapters SET Checksum='{0}' WHERE ID={1};", (file.Checksum ?? string.Empty).Replace("'", "''"), file.ID);
					sqlLst.Add(sql);
				}
				// All UPDATE statements go to the list overload in one call; the cache is then
				// patched only for chapters already loaded.
				db.DataConnection.ExecuteNonQuery(sqlLst);
			}

			foreach (ClkPackage.Chapter file in clkPkg.Chapters)
			{
				ElvaRiaVideo.CV_VideoChaptersRow row = dsLib.CV_VideoChapters.FirstOrDefault(c => c.ID == file.ID);
				if (row != null)
				{
					row.Checksum = file.Checksum;
					row.AcceptChanges();
				}
			}
		}

		public void UpdateVideoChapterChecksum(int chapterId, string checksum)
		{
			using (Database db = new Database() { DataSource = this.DatabaseFilePath })
			{
				string sql = string.Format("UPDATE CV_VideoChapters SET Checksum='{0}' WHERE ID={1};", (checksum ?? string.Empty).Replace("'", "''"), chapterId);
				db.DataConnection.ExecuteNonQuery(sql);
			}

			ElvaRiaVideo.CV_VideoChaptersRow row = dsLib.CV_VideoChapters.FirstOrDefault(c => c.ID == chapterId);
			if (row != null)
			{
				row.Checksum = checksum;
				row.AcceptChanges();
			}
		}

		public void UpdateVideoChapterFileStatus(int chapterId, int fileStatus)
		{
			using (Database db = new Database() { DataSource = this.DatabaseFilePath })
			{
				string sql = string.Format("UPDATE CV_VideoChapters SET FileStatus={0} WHERE ID={1};", fileStatus, chapterId);
				db.DataConnection.ExecuteNonQuery(sql);
			}

			ElvaRiaVideo.CV_VideoChaptersRow row = dsLib.CV_VideoChapters.FirstOrDefault(c => c.ID == chapterId);
			if (row != null)
			{
				row.FileStatus = fileStatus;
				row.AcceptChanges();
			}
		}

		public void RemoveVideoChapterFileStatus(int fileStatus)
		{
			using (Database db = new Database() { DataSource = this.DatabaseFilePath })
			{
				// Uses Access integer division (\) and MOD to pick rows where the fileStatus bit
				// is set, then subtracts it. Example with fileStatus 4: 6\4=1, odd, so 6 becomes
				// 2; 3\4=0, so 3 is left alone.
				string sql = string.Format("UPDATE CV_VideoChapters SET FileStatus=FileStatus-{0} WHERE (FileStatus\\{0}) MOD 2 = 1;", fileStatus);
				db.DataConnection.ExecuteNonQuery(sql);
			}

			foreach (ElvaRiaVideo.CV_VideoChaptersRow row in dsLib.CV_VideoChapters)
			{
				// Clears the same bit on every cached chapter: 6 & ~4 = 2, 3 & ~4 = 3. This
				// matches the SQL when fileStatus is a single bit value.
				row.FileStatus = row.FileStatus & ~fileStatus;
				row.AcceptChanges();
			}
		}
		#endregion

		public int CountVideos()
		{
			// Counts cached rows only, so the result reflects what has been loaded, not the
			// database.
			return dsLib.CV_Videos.Count(l => l.ObjectTypeID == (int)Common.ObjectTypeEnum.Video);
		}

		void RemoveVideoChapterTable()
		{
			dsLib.CV_VideoChapters.Clear();
		}

		void RemoveVideoChapterTable(int recordId)
		{
			foreach (var item in dsLib.CV_VideoChapters.Where(r => r.VideoID == recordId))
			{
				item.Delete();
			} // loolp end
			// AcceptChanges on the whole DataSet detaches the rows marked deleted, and also
			// commits any pending edits in the other tables.
			dsLib.AcceptChanges();
		}

		void RemoveVideoChapterTableSingle(int chapterId)
		{
			foreach (var item in dsLib.CV_VideoChapters.Where(r => r.ID == chapterId))
			{
				item.Delete();
			} // loolp end
			dsLib.AcceptChanges();
		}

		void RemoveVideoChapterTableItem(int id)
		{
			ElvaRiaVideo.CV_VideoChaptersRow row = dsLib.CV_VideoChapters.FirstOrDefault(c => c.ID == id);
			if (row != null)
			{
				row.Delete();
			}
			dsLib.AcceptChanges();
		}

		void LoadVideoChapterTable(OleDbConnection conn)
		{
			// The inner join drops chapters whose video or whose video's category is missing.
			string sql = "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID;";
			conn.Fill(dsLib, dsLib.CV_VideoChapters.TableName, sql);
		}

		void LoadVideoChapterTable(OleDbConnection conn, int recordId)
		{
			// Rows arrive ordered by chapter number, then ID, the same order the sort methods use.
			string sql = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.VideoID={0} ORDER BY c.ChapterNumber, c.ID;", recordId);
			conn.Fill(dsLib, dsLib.CV_VideoChapters.TableName, sql);
		}

		void LoadVideoChapterTableSingle(OleDbConnection conn, int chapterId)
		{
			string sql = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.ID={0};", chapterId);
			conn.Fill(dsLib, dsLib.CV_VideoChapters.TableName, sql);
		}

		void LoadVideoChapterTableItem(OleDbConnection conn, int id)
		{
			string sql = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.ID={0};", id);
			conn.Fill(dsLib, dsLib.CV_VideoChapters.TableName, sql);
		}

		void UpdateVideoChapterTitle(OleDbConnection conn, int id, string title)
		{
			// A null title throws before any SQL is sent; quotes are doubled for the Access
			// literal.
			string sql = string.Format("UPDATE CV_VideoChapters SET ChapterTitle='{0}' WHERE ID={1};", title.Replace("'", "''"), id);
			conn.ExecuteNonQuery(sql);
		}

		void UpdateVideoChapterTitleInCache(int id, string title)
		{
			ElvaRiaVideo.CV_VideoChaptersRow row = dsLib.CV_VideoChapters.FirstOrDefault(r => r.ID == id);
			if (row != null)
			{
				row.ChapterTitle = title;
				row.AcceptChanges();
			}
		}

		void UpdateVideoChapterSubtitle(OleDbConnection conn, int chapterId, bool hasSubtitle)
		{
			// The boolean is written as 1 or 0 through Convert.ToInt32.
			string sql = string.Format("UPDATE CV_VideoChapters SET SubtitleAvailable='{0}' WHERE ID={1};", Convert.ToInt32(hasSubtitle), chapterId);
			conn.ExecuteNonQuery(sql);
		}

		void UpdateVideoChapterSubtitleInCache(int chapterId, bool hasSubtitle)
		{
			ElvaRiaVideo.CV_VideoChaptersRow row = dsLib.CV_VideoChapters.FirstOrDefault(r => r.ID == chapterId);
			if (row != null)
			{
				row.SubtitleAvailable = Convert.ToInt32(hasSubtitle);
				row.AcceptChanges();
			}
		}

		/// <summary>
		/// Builds one UPDATE per chapter, numbering them 1..n in cached order; the cache itself is
		/// left unchanged here. Example: cached numbers 2,5,5 (IDs 7,3,9) become IDs 7→1, 3→2, 9→3.
		/// </summary>
		void SortVideoChapterOrder(OleDbConnection conn, int recordId)
		{
			var list = from videoRow in dsLib.CV_VideoChapters.Where(videoRow => videoRow.VideoID == recordId).OrderBy(videoRow => videoRow.ChapterNumber).ThenBy(videoRow => videoRow.ID) select videoRow;
			int newOrder = 1;
			List<string> sqlLst = new List<string>();
			foreach (var videoRow in list)
			{
				string sql = string.Format("UPDATE CV_VideoChapters SET ChapterNumber={0} WHERE ID={1};", newOrder, videoRow.ID);
				newOrder++;
				sqlLst.Add(sql);
			}
			conn.ExecuteNonQuery(sqlLst);
		}

		void SortVideoChapterOrderInCache(int recordId)
		{
			var list = from videoRow in dsLib.CV_VideoChapters.Where(videoRow => videoRow.VideoID == recordId).OrderBy(videoRow => videoRow.ChapterNumber).ThenBy(videoRow => videoRow.ID) select videoRow;
			int newOrder = 1;
			foreach (var videoRow in list)
			{
				// OrderBy buffers all rows before yielding, so renumbering inside the loop does
				// not disturb the order being walked.
				videoRow.ChapterNumber = newOrder++;
				videoRow.AcceptChanges();
			}
		}

		#region podcast episode
		public void LoadPodcastEpisode(int recordId)
		{
			using (Database db = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				// Same remove-then-fill pattern as chapters, so a reload replaces that record's
				// cached episodes.
				RemovePodcastEpisodeTable(recordId);
				LoadPodcastEpisodeTable(conn, recordId);
			}
		}
		#endregion

		public int CountPodcasts()
		{
			// Like CountVideos, counts only cached rows, filtered by the podcast object type.
			return dsLib.CV_Videos.Count(l => l.ObjectTypeID == (int) Common.ObjectTypeEnum.Podcast);
		}

		void RemovePodcastEpisodeTable()
		{
			dsLib.CV_PodcastEpisodes.Clear();
		}

		void RemovePodcastEpisodeTable(int recordId)
		{
			foreach (var item in dsLib.CV_PodcastEpisodes.Where(r => r.VideoID == recordId))
			{
				item.Delete();
			} // loolp end
			dsLib.AcceptChanges();
		}

		void LoadPodcastEpisodeTable(OleDbConnection conn)
		{
			string sql = "SELECT c.* FROM CV_Categories a, CV_Videos b, CV_PodcastEpisodes c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID;";
			conn.Fill(dsLib, dsLib.CV_PodcastEpisodes.TableName, sql);
		}

		void LoadPodcastEpisodeTable(OleDbConnection conn, int recordId)
		{
			// Unlike the chapter load, no ORDER BY is applied, so episode order is whatever the
			// database returns.
			string sql = string.Format("SELECT c.* FROM CV_Categories a, CV_Videos b, CV_PodcastEpisodes c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.VideoID={0};", recordId);
			conn.Fill(dsLib, dsLib.CV_PodcastEpisodes.TableName, sql);
		}
	}
}
