/*
 * Keeps the in-memory typed dataset dsLib in step with the OleDb database file at DatabaseFilePath
 * for categories, series and library records. Each public operation opens its own Database, runs
 * SQL on its connection and, for writes, then makes the same change to the cached rows after the
 * connection is disposed, so the cache is touched only once the database step has returned. Record
 * loads first drop the cached row for an id and then refill it, together with the detail table
 * picked by the record's object type and its resources. Most cache edits end with AcceptChanges,
 * so cached rows carry no pending edits.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElvaRiaPackageUtil;
using System.ComponentModel;
using System.Data;
using System.Data.OleDb;

namespace ElvaRia.Data.Local
{
	public partial class DirectLibraryDataSource : System.IDisposable, System.IServiceProvider, System.ComponentModel.INotifyPropertyChanged, ILibraryDataSource, ElvaRiaPackageUtil.ICvdbReader
	{
		/// <summary>
		/// Sets the cached category's ParentID, and its HomeStatus only when homeStatus is above
		/// zero. The two helper calls at the end run even when the category is not cached.
		/// </summary>
		private void UpdateCategoryParentCategoryInCache(int categoryId, int parentCategoryId, int permission, int homeStatus)
		{
			// Update value in dataset
			ElvaRiaVideo.CV_CategoriesRow c = dsLib.CV_Categories.FirstOrDefault(cr => cr.ID == categoryId);
			if (c != null)
			{
				c.ParentID = parentCategoryId;
				if (homeStatus > 0) c.HomeStatus = homeStatus;
				// Commits the edit so the cached row shows no pending change that a later dataset
				// update would pick up.
				c.AcceptChanges();
			}

			UpdateCategoriesPermission(categoryId, permission);
			if (homeStatus > 0) UpdateCategoriesHomeStatus(categoryId, homeStatus);
		}

		/// <summary>
		/// Builds one batch in a fixed order. Permission statements come first, then child
		/// categories and records are moved to destinationId, and the delete comes last, so nothing
		/// is left pointing at the removed id. Ids are integers formatted straight into the SQL.
		/// </summary>
		private void MergeCategories(OleDbConnection conn, int sourceId, int destinationId, int permission)
		{
			string sql = null;
			List<string> sqlBatch = new List<string>();

			// Update permission of all category to be merged.
			GeneratePermissionUpdateQueryForCategories(sqlBatch, sourceId, permission);

			// Move all sub categories to new destination
			sql = string.Format("UPDATE CV_Categories SET ParentID={0} WHERE ParentID={1};", destinationId, sourceId);
			sqlBatch.Add(sql);

			// Move all records from old category to new destination
			sql = string.Format("UPDATE CV_Videos SET CategoryID={0} WHERE CategoryID={1};", destinationId, sourceId);
			sqlBatch.Add(sql);

			// Delete the old category
			sql = string.Format("DELETE FROM CV_Categories WHERE ID={0};", sourceId);
			sqlBatch.Add(sql);

			// Sends the whole batch through the connection helper in the order it was built.
			conn.ExecuteNonQuery(sqlBatch);
		}

		/// <summary>
		/// Applies the same four steps to dsLib in the same order as MergeCategories, so the cache
		/// matches the database after a merge.
		/// </summary>
		private void MergeCategoriesInCache(int sourceId, int destinationId, int permission)
		{
			// Update permission of all category in source
			UpdateCategoriesPermission(sourceId, permission);

			// Move all sub categories to new destination
			foreach (ElvaRiaVideo.CV_CategoriesRow c in dsLib.CV_Categories.Where(cr => cr.ParentID == sourceId))
			{
				c.ParentID = destinationId;
				c.AcceptChanges();
			}

			// Move all records from old category to new destination
			foreach (ElvaRiaVideo.CV_VideosRow r in dsLib.CV_Videos.Where(vr => vr.CategoryID == sourceId))
			{
				r.CategoryID = destinationId;
				r.AcceptChanges();
			}

			// Delete the old category
			ElvaRiaVideo.CV_CategoriesRow cat = dsLib.CV_Categories.FirstOrDefault(c => c.ID == sourceId);
			// Delete only marks the row. The AcceptChanges that follows removes it from the table,
			// along with any other pending edit in dsLib.
			if (cat != null) cat.Delete();
			dsLib.AcceptChanges();
		}

		private int GetParentCategory(OleDbConnection conn, int categoryId)
		{
			string sql = string.Format("SELECT ParentID FROM CV_Categories WHERE ID={0};", categoryId);
			// Returns the ParentID column of the matching row, read as an int by the scalar
			// helper.
			return conn.ExecuteScalar<int>(sql);
		}

		public void RemoveSeries(int id)
		{
			// Writes to the database first. The cache is changed only if this block completes
			// without throwing.
			using (Database db = new Database { DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				this.RemoveSeries(conn, id);
			}

			this.RemoveSeriesInCache(id);
		}

		/// <summary>
		/// Empties the cached series table so the following LoadSeriesTable starts from no rows.
		/// </summary>
		private void RemoveSeriesTable()
		{
			dsLib.CV_Series.Clear();
		}

		private void LoadSeriesTable(OleDbConnection conn)
		{
			string sql = "SELECT * FROM CV_Series;";
			conn.Fill(dsLib, dsLib.CV_Series.TableName, sql);
		}

		private void RemoveSeries(OleDbConnection conn, int id)
		{
			string sql = null;
			sql = string.Format("DELETE FROM CV_Series WHERE ID={0};", id);
			conn.ExecuteNonQuery(sql);
		}

		private void RemoveSeriesInCache(int id)
		{
			// delete series
			ElvaRiaVideo.CV_SeriesRow s = dsLib.CV_Series.FirstOrDefault(sr => sr.ID == id);
			if (s != null)
			{
				s.Delete();
				// Delete followed by AcceptChanges removes the row from the table instead of
				// leaving it marked as deleted.
				dsLib.AcceptChanges();
			}
		}

		/// <summary>
		/// Fills CV_Videos with every record whose CategoryID matches an existing category. The
		/// inner join leaves out records whose category row is missing. Cached rows are not cleared
		/// first.
		/// </summary>
		public void LoadRecordBriefContent()
		{
			using (Database db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;

				this.LoadRecordTable(conn);
			}
		}

		/// <summary>
		/// Lighter reload of one record: its row, the detail table for the given type, and its
		/// resources. Unlike LoadRecordContent, a None type is not looked up, so no detail table is
		/// loaded for it, and categories, series and tags are left as they are.
		/// </summary>
		public void LoadRecordBriefContent(int id, ElvaRiaPackageUtil.ClkPackage.ObjectType type)
		{
			using (Database db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;

				// Drops the stale cached row before the fill, so the record's row in the cache
				// comes from this query.
				this.RemoveRecordTable(id);
				this.LoadRecordTable(conn, id);

				switch (type)
				{
					// LOAD Specific Table
					case ClkPackage.ObjectType.AudioBundle:
						this.LoadAudioChapterTable(conn, id);
						break;

					case ClkPackage.ObjectType.Images:
						this.LoadImageFileTable(conn, id);
						break;

					case ClkPackage.ObjectType.LearningObject:
						this.LoadLearningObjectFileTable(conn, id);
						break;

					case ClkPackage.ObjectType.Podcast:
						this.LoadPodcastEpisodeTable(conn, id);
						break;

					case ClkPackage.ObjectType.Video:
						this.LoadVideoChapterTable(conn, id);
						break;

					case ClkPackage.ObjectType.None:
					default:
						// Do Nothing
						break;
				}

				this.LoadResourceTable(conn, id);
			}
		}

		/// <summary>
		/// Full reload for one record. All categories, series and tags are reloaded, while the
		/// record row, its detail rows, resources and tag map are reloaded for this id only.
		/// </summary>
		public void LoadRecordContent(int id, ElvaRiaPackageUtil.ClkPackage.ObjectType type)
		{
			using (Database db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;

				this.RemoveCategoryTable();
				this.LoadCategoryTable(conn);

				this.RemoveRecordTable(id);
				this.LoadRecordTable(conn, id);
				
				// GetObjectType reads the cache, so it must run after LoadRecordTable. If the join
				// returned no row, the type stays None and no detail table is loaded.
				if (type == ClkPackage.ObjectType.None)
				{
					// Back track to find object type
					type = this.GetObjectType(id);
				}
				switch (type)
				{
					// LOAD Specific Table
					case ClkPackage.ObjectType.AudioBundle:
						this.LoadAudioChapterTable(conn, id);
						break;

					case ClkPackage.ObjectType.Images:
						this.LoadImageFileTable(conn, id);
						break;

					case ClkPackage.ObjectType.LearningObject:
						this.LoadLearningObjectFileTable(conn, id);
						break;

					case ClkPackage.ObjectType.Podcast:
						this.LoadPodcastEpisodeTable(conn, id);
						break;

					case ClkPackage.ObjectType.Video:
						this.LoadVideoChapterTable(conn, id);
						break;

					case ClkPackage.ObjectType.None:
					default:
						// Do Nothing
						break;
				}

				this.LoadResourceTable(conn, id);

				this.RemoveSeriesTable();
				this.LoadSeriesTable(conn);

				this.RemoveTagTable();
				this.LoadTagTable(conn);

				// Only the tag-map rows of this record are refreshed; the tag table itself was
				// reloaded whole just above.
				this.RemoveTagMapTable(id);
				this.LoadTagMapTable(conn, id);
			}
		}

		/// <summary>
		/// Reads the value while the connection is open and updates the cache after it is closed.
		/// </summary>
		public void LoadRecordHomeStatus(int id)
		{
			int homeStatus = 0;
			using (Database db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				homeStatus = this.GetRecordHomeStatus(conn, id);
			}
			this.UpdateRecordHomeStatusInCache(id, homeStatus);
		}

		public void LoadRecordHomeDirectLink(int id)
		{
			string homeDirectLink = null;
			using (Database db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				homeDirectLink = this.GetRecordHomeDirectLink(conn, id);
			}

			this.UpdateRecordHomeDirectLinkInCache(id, homeDirectLink);
		}

		public void UpdateRecordTitle(int id, string title)
		{
			using (Database db = new Database { DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				this.UpdateRecordTitle(conn, id, title);
			}
			this.UpdateRecordTitleInCache(id, title);
		}

		/// <summary>
		/// Returns false when the record is not cached, whatever the stored title is. The
		/// comparison is case-sensitive, so a cached "Intro" against "intro" counts as changed.
		/// </summary>
		public bool IsRecordTitleChanged(int id, string title)
		{
			ElvaRiaVideo.CV_VideosRow r = dsLib.CV_Videos.FirstOrDefault(vr => vr.ID == id);
			return r != null && r.VideoTitle != title;
		}

		/// <summary>
		/// Touches only the cache; no database access. It removes the record row, the detail rows
		/// for the given type and the resource rows.
		/// </summary>
		public void RemoveRecordContent(int id, ElvaRiaPackageUtil.ClkPackage.ObjectType type)
		{
			this.RemoveRecordTable(id);

			switch (type)
			{
				// Remove Specific table
				case ClkPackage.ObjectType.AudioBundle:
					this.RemoveAudioChapterTable(id);
					break;

				case ClkPackage.ObjectType.Images:
					this.RemoveImageFileTable(id);
					break;

				case ClkPackage.ObjectType.LearningObject:
					this.RemoveLearningObjectFileTable(id);
					break;

				case ClkPackage.ObjectType.Podcast:
					this.RemovePodcastEpisodeTable(id);
					break;

				case ClkPackage.ObjectType.Video:
					this.RemoveVideoChapterTable(id);
					break;

				case ClkPackage.ObjectType.None:
				default:
					// Do nothing
					break;
			}

			this.RemoveResourceTable(id);
		}

		/// <summary>
		/// The type comes from the cached row, so the record should be loaded first; otherwise it
		/// is None and no detail table is chosen.
		/// </summary>
		public void MoveRecordContent(int recordId, int categoryId, int permission, int categoryHomeStatus)
		{
			// retrieve type from dataset
			ClkPackage.ObjectType type = this.GetObjectType(recordId);

			using (Database db = new Database { DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				this.UpdateRecordCategory(conn, type, recordId, categoryId, permission, categoryHomeStatus);
			}

			this.UpdateRecordCategoryInCache(type, recordId, categoryId, permission, categoryHomeStatus);
		}

		/// <summary>
		/// Builds the row in a throwaway typed dataset with constraint checking off and saves it
		/// through db.Update. The id is read from that row afterwards, then the record is loaded
		/// into dsLib from the database and the id is returned.
		/// </summary>
		public int AddNewRecord(int categoryId, ClkPackage.ObjectType objectType, int attributes, string title, string duration, string year, string producer, string itemCode, string distributor, string description, string level, string source, string publisher, int audienceValue, int rating, int permission, int homeStatus)
		{
			using (Database db = new Database { DataSource = this.DatabaseFilePath })
			{
				using (ElvaRiaVideo ds = new ElvaRiaVideo { EnforceConstraints = false })
				{
					ElvaRiaVideo.CV_VideosRow r = ds.CV_Videos.NewCV_VideosRow();
					r.Attributes = attributes;
					r.AudienceRatingID = rating;
					r.CategoryID = categoryId;
					r.Description = description;
					r.Distributor = distributor;
					r.Duration = duration;
					r.GradeLevel = level;
					r.HomeStatus = homeStatus;
					r.IntendedAudienceValue = audienceValue;
					r.ItemCode = itemCode;
					r.ObjectTypeID = (int)objectType;
					r.PermissionValue = permission;
					r.Producer = producer;
					r.ProdYear = year;
					r.Publisher = publisher;
 					r.Source = source;
					r.VideoTitle = title;

					ds.CV_Videos.AddCV_VideosRow(r);
					// A ref argument must have exactly the parameter's type, so the typed dataset
					// is passed through a DataSet-typed local.
					System.Data.DataSet dsVideo = ds;
					db.Update(ref dsVideo, ds.CV_Videos.TableName);

					int rId = r.ID;
					OleDbConnection conn = db.DataConnection;
					// Runs on the same Database, after the insert, with the new id.
					this.UpdateRecordLocationRef(conn, rId);
					this.LoadRecordTable(conn, rId);

					return rId;
				}
			}
		}

		public void UpdateVideoSyncStatus(ClkPackage clkPkg)
		{
			using (Database db = new Database { DataSource = this.DatabaseFilePath })
			{
				// Null links are stored as empty strings, and single quotes are doubled to stay
				// inside the SQL literals: "it's" is written as 'it''s'.
				string sql = string.Format("UPDATE CV_Videos SET HomeURL='{0}', HomeEmbeddedLink='{1}', HomeStatus={2} WHERE ID={3};", (clkPkg.HomeDirectLink ?? string.Empty).Replace("'", "''"), (clkPkg.HomeHtmlLink ?? string.Empty).Replace("'", "''"), clkPkg.HomeStatus, clkPkg.ID);
				db.DataConnection.ExecuteNonQuery(sql);
			}

			ElvaRiaVideo.CV_VideosRow r = dsLib.CV_Videos.FirstOrDefault(vr => vr.ID == clkPkg.ID);
			if (r != null)
			{
				// The cache gets the link values as given, not the empty-string form written to
				// the database.
				r.HomeURL = clkPkg.HomeDirectLink;
				r.HomeEmbeddedLink = clkPkg.HomeHtmlLink;
				r.HomeStatus = clkPkg.HomeStatus;
				r.AcceptChanges();
			}
		}

		public int GetRecordCategory(int recordId)
		{
			using (Database db = new Database { DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				// Returning from inside the using block still disposes the Database.
				return this.GetRecordCategory(conn, recordId);
			}
		}

		public int GetRecordId(string itemCode)
		{
			using (Database db = new Database { IsReadOnly = true, DataSource = this.DatabaseFilePath })
			{
				OleDbConnection conn = db.DataConnection;
				return this.GetSingleRecordIdByItemCode(conn, itemCode);
			}
		}

		private void RemoveRecordTable()
		{
			dsLib.CV_Videos.Clear();
		}

		/// <summary>
		/// The AcceptChanges at the end runs even when no row matched, and it commits every pending
		/// edit across all of dsLib's tables.
		/// </summary>
		private void RemoveRecordTable(int id)
		{
			ElvaRiaVideo.CV_VideosRow r = dsLib.CV_Videos.FirstOrDefault(vr => vr.ID == id);
			if (r != null)
			{
				r.Delete();
			}
			dsLib.AcceptChanges();
		}

		private void LoadRecordTable(OleDbConnection conn)
		{
			string sql = "SELECT b.* FROM CV_Categories a, CV_Videos b WHERE a.ID=b.CategoryID;";
			conn.Fill(dsLib, this.dsLib.CV_Videos.TableName, sql);
		}

		private void LoadRecordTable(OleDbConnection conn, int id)
		{
			// Same inner join as the full load, so a record whose category row is missing is not
			// loaded.
			string sql = string.Format("SELECT b.* FROM CV_Categories a, CV_Videos b WHERE a.ID=b.CategoryID AND b.ID={0};", id);
			conn.Fill(dsLib, this.dsLib.CV_Videos.TableName, sql);
		}

		/// <summary>
		/// Reads only the cache and returns None when the record is absent. Casting any int to an
		/// enum does not throw, so the catch covers a failing read of ObjectTypeID, such as a null
		/// column on the typed row.
		/// </summary>
		private ClkPackage.ObjectType GetObjectType(int id)
		{
			ElvaRiaVideo.CV_VideosRow r = dsLib.CV_Videos.FirstOrDefault(vr => vr.ID == id);
			if (r == null)
			{
				return ClkPackage.ObjectType.None;
			}

			try
			{
				return (ClkPackage.ObjectType)r.ObjectTypeID;
			}
			catch
			{
				return ClkPackage.ObjectType.None;
			}
		}

		private void UpdateRecordTitle(OleDbConnection conn, int id, string title)
		{
			// Quotes are doubled for the SQL literal. Replace is called on title, so a null title
			// throws before any SQL runs.
			string sql = string.Format("UPDATE CV_Videos SET VideoTitle='{0}' WHERE ID={1};", title.Replace("'", "''"), id);
			conn.ExecuteNonQuery(sql);
		}

		private void UpdateRecordTitleInCache(int id, string title)
		{
			ElvaRiaVideo.CV_VideosRow r = dsLib.CV_Videos.FirstOrDefault(vr => vr.ID == id);
			if (r != null)
			{
				r.VideoTitle = title;
				r.AcceptChanges();
			}
		}

		/// <summary>
		/// Builds one batch that moves the record and gives the new permission to the record, its
		/// detail rows and its resources. The detail table comes from type.
		/// </summary>
		private void UpdateRecordCategory(OleDbConnection conn, ClkPackage.ObjectType type, int recordId, int categoryId, int permission, int categoryHomeStatus)
		{
			string sql = null;
			List<string> sqlBatch = new List<string>();

			sql = string.Format("UPDATE CV_Videos SET CategoryID={0} WHERE ID={1};", categoryId, recordId);
			sqlBatch.Add(sql);
			sql = string.Format("UPDATE CV_Videos SET PermissionValue={0} WHERE ID={1};", permission, recordId);
			sqlBatch.Add(sql);
			if (categoryHomeStatus > 0)
			{
				// Must run before the next statement. NULL + 1 stays NULL, so a null HomeStatus is
				// first set to 1, which the next statement then leaves alone.
				sql = string.Format("UPDATE CV_Videos SET HomeStatus= {0} WHERE ID={1} AND HomeStatus IS NULL;", 1, recordId);
				sqlBatch.Add(sql);
				// HomeStatus \ 1 is the value itself. For an even value, 1 is added: 4 becomes 5,
				// while 5 is unchanged.
				sql = string.Format("UPDATE CV_Videos SET HomeStatus= HomeStatus + {0} WHERE ID={1} AND ((HomeStatus \\ {0}) MOD 2 = 0);", 1, recordId);
				sqlBatch.Add(sql);
			}

			switch (type)
			{
				case ClkPackage.ObjectType.AudioBundle:
					sql = string.Format("UPDATE CV_AudioChapters SET PermissionValue={0} WHERE AudioID={1};", permission, recordId);
					break;

				case ClkPackage.ObjectType.Images:
					sql = string.Format("UPDATE CV_ImageFiles SET PermissionValue={0} WHERE ImageID={1};", permission, recordId);
					break;

				case ClkPackage.ObjectType.LearningObject:
					sql = string.Format("UPDATE CV_LearningObjectFiles SET PermissionValue={0} WHERE LearningObjectID={1};", permission, recordId);
					break;

				case ClkPackage.ObjectType.Podcast:
					sql = string.Format("UPDATE CV_PodcastEpisodes SET PermissionValue={0} WHERE VideoID={1};", permission, recordId);
					break;

				case ClkPackage.ObjectType.Video:
					sql = string.Format("UPDATE CV_VideoChapters SET PermissionValue={0} WHERE VideoID={1};", permission, recordId);
					break;

				case ClkPackage.ObjectType.None:
				default:
					// Do nothing
					break;
			}
			sqlBatch.Add(sql);

			// Resources are matched by VideoID for every object type.
			sql = string.Format("UPDATE CV_Resources SET PermissionValue={0} WHERE VideoID={1};", permission, recordId);
			sqlBatch.Add(sql);

			conn.ExecuteNonQuery(sqlBatch);
		}

		/// <summary>
		/// Mirrors UpdateRecordCategory on the cache. Only detail and resource rows already loaded
		/// for the record get the new permission, and one AcceptChanges at the end commits them
		/// all.
		/// </summary>
		private void UpdateRecordCategoryInCache(ClkPackage.ObjectType type, int recordId, int categoryId, int permission, int categoryHomeStatus)
		{
			ElvaRiaVideo.CV_VideosRow r = dsLib.CV_Videos.FirstOrDefault(vr => vr.ID == recordId);
			if (r != null)
			{
				r.CategoryID = categoryId;
				r.PermissionValue = permission;
				if (categoryHomeStatus > 0)
				{
					// As in the database, the lowest bit is set only when it is clear: 4 becomes 5
					// and 5 stays 5.
					if (r.HomeStatus % 2 == 0) r.HomeStatus = r.HomeStatus + 1;
				}
			}

			switch (type)
			{
				case ClkPackage.ObjectType.AudioBundle:
					// CV_AudioChapters
					foreach (ElvaRiaVideo.CV_AudioChaptersRow ac in dsLib.CV_AudioChapters.Where(x => x.AudioID == recordId))
					{
						ac.PermissionValue = permission;
					}
					break;

				case ClkPackage.ObjectType.Images:
					// CV_ImageFiles
					foreach (ElvaRiaVideo.CV_ImageFilesRow imf in dsLib.CV_ImageFiles.Where(x => x.ImageID == recordId))
					{
						imf.PermissionValue = permission;
					}
					break;

				case ClkPackage.ObjectType.LearningObject:
					// CV_LearningObjectFiles
					foreach (ElvaRiaVideo.CV_LearningObjectFilesRow lof in dsLib.CV_LearningObjectFiles.Where(x => x.LearningObjectID == recordId))
					{
						lof.PermissionValue = permission;
					}
					break;

				case ClkPackage.ObjectType.Podcast:
					// CV_PodcastEpisodes
					foreach (ElvaRiaVideo.CV_PodcastEpisodesRow pe in dsLib.CV_PodcastEpisodes.Where(x => x.VideoID == recordId))
					{
						pe.PermissionValue = permission;
					}
					break;

				case ClkPackage.ObjectType.Video:
					// CV_VideoChapters
					foreach (ElvaRiaVideo.CV_VideoChaptersRow vc in dsLib.CV_VideoChapters.Where(x => x.VideoID == recordId))
					{
						vc.PermissionValue = permission;
					}
					break;

				case ClkPackage.ObjectType.None:
				default:
					// Do Nothing
					break;
			} // End of switch

			// CV_Resources
			foreach (ElvaRiaVideo.CV_ResourcesRow row in dsLib.CV_Resources.Where(res => res.VideoID == recordId))
			{
				row.PermissionValue = permission;
			}

			dsLib.AcceptChanges();
		}

		private int GetRecordHomeStatus(OleDbConnection conn, int id)
		{
			string sql = string.Format("SELECT HomeStatus FROM CV_Videos WHERE ID={0};", id);
			// Returns the HomeStatus of the record, read as an int by the scalar helper.
			// LoadRecordHomeStatus passes it to the cache.
			return conn.ExecuteScalar<int>(sql);
		}
		
	}
}
