using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.OleDb;
using ElvaRia.Data.Local.Models;
using ElvaRiaPackageUtil;

// using the OleDbConnection uses less memory than using a pre-extracted dataset, as it loads only the relevant objects individually

namespace ElvaRia.Data.Local
{
	public partial class DirectLibraryDataSource : ILibraryDataSource
	{
		/// <summary>
		/// Count the number of learning objects
		/// </summary>
		public int CountLearningObjects()
		{
			// This counts only the rows already loaded into dsLib, not the database table.
			return (from l in dsLib.CV_Videos where l.ObjectTypeID == (int)RecordObjectType.LearningObject select l).Count();
		}

		/// <summary>
		/// Removes all rows from the LearningObjectFile table
		/// </summary>
		private void RemoveLearningObjectFileTable()
		{
			dsLib.CV_LearningObjectFiles.Clear();
		}

		/// <summary>
		/// Removes all rows from the LearningObjectFile table that have LearningObjectFile IDs equal to the recordId
		/// </summary>
		private void RemoveLearningObjectFileTable(int recordId)
		{
			foreach (var learningObjectFile in dsLib.CV_LearningObjectFiles.Where(lof => lof.LearningObjectID == recordId))
				learningObjectFile.Delete();
			// AcceptChanges applies to the whole dataset, not only this table. Deleted rows are
			// dropped from memory and are never written back to the database.
			dsLib.AcceptChanges(); // only irrelevant rows were deleted, so it's OK to accept changes
		}

		/// <summary>
		/// Loads all rows from the LearningObjectFile table where the associated record is in a category
		/// </summary>
		private void LoadLearningObjectFileTable(OleDbConnection conn)
		{
			string sql =
				"SELECT c.* " +
				"FROM CV_Categories a, CV_Videos b, CV_LearningObjectFiles c " +
				"WHERE a.ID=b.CategoryID " +
				"AND b.ID=c.LearningObjectID;"
				;
			// The inner join with CV_Categories excludes files whose record has no matching
			// category. Fill adds to whatever rows the table already holds.
			conn.Fill(dsLib, dsLib.CV_LearningObjectFiles.TableName, sql);
		}

        /// <summary>
        /// Loads rows from the LearningObjectFile table with the specified record id where the associated record is in a category
        /// </summary>
        private void LoadLearningObjectFileTable(OleDbConnection conn, int recordId)
        {
            string sql =
                "SELECT c.* " +
                "FROM CV_Categories a, CV_Videos b, CV_LearningObjectFiles c " +
                "WHERE a.ID=b.CategoryID " +
                "AND b.ID=c.LearningObjectID " +
                "AND c.LearningObjectID=" + recordId + ";"
            ;
            conn.Fill(dsLib, dsLib.CV_LearningObjectFiles.TableName, sql);
        }

        /// <summary>
        /// Copies the tag maps from the sourceId record to the destinationId record.
        /// </summary>
        public void CopyRecordTags(int sourceId, int destinationId)
        {
            using (Database db = new Database())
            {
                db.DataSource = DatabaseFilePath;
                OleDbConnection conn = db.DataConnection;

                // CopyRecordTags reads the source's tags from dsLib, so the source's maps must be
                // loaded first. Because the load joins on category and tag, a source with no
                // category or only dangling maps copies nothing.
                LoadTagMapTable(conn, sourceId); // dsLib will then not contain any rows without tags
                CopyRecordTags(conn, sourceId, destinationId);
                // This reloads the destination's maps so that dsLib reflects the rows just
                // inserted.
                LoadTagMapTable(conn, destinationId);
            }
        }

        /// <summary>
        /// Delete empty tags, tag maps without any tag, tag maps without any record, and then tags without any record. At most MAX_DELETE_COUNT is deleted at a time.
        /// </summary>
        public void TidyTags()
        {
            using (Database db = new Database())
            {
                db.DataSource = DatabaseFilePath;
                OleDbConnection conn = db.DataConnection;

                // The order matters. Deleting empty tags first leaves their maps without a tag, so
                // the next step removes those maps in the same call. Removing maps without a tag
                // or record can then leave tags unreferenced, which the last step deletes.
                DeleteTagsEmpty(conn);
                DeleteTagMapsWithoutTag(conn);
                DeleteTagMapsWithoutRecord(conn);
                // This runs last so that it sees the tag maps already removed by the two steps
                // above.
                DeleteTagsNotReferenced(conn);
            }
        }

		/// <summary>
		/// Removes all rows from the Tag table
		/// </summary>
		private void RemoveTagTable()
		{
			dsLib.CV_Tags.Clear();
		}

		/// <summary>
		/// Loads all rows from the Tag table
		/// </summary>
		private void LoadTagTable(OleDbConnection conn)
		{            
            string sql = "SELECT * FROM CV_Tags;";
			conn.Fill(dsLib, dsLib.CV_Tags.TableName, sql);
		}

		/// <summary>
		/// Removes all rows from the TagMap table
		/// </summary>
		private void RemoveTagMapTable()
		{
			dsLib.CV_TagMaps.Clear();
		}

		/// <summary>
		/// Removes all rows from the TagMap table that have recordIds equal to the recordId
		/// </summary>
		private void RemoveTagMapTable(int recordId)
		{
			foreach (var tagMap in dsLib.CV_TagMaps.Where(lof => lof.VideoID == recordId))
				tagMap.Delete();
			// As above, this commits every pending change in dsLib, and the deleted tag maps are
			// only removed from memory.
			dsLib.AcceptChanges(); // only irrelevant rows were deleted, so it's OK to accept changes
		}

		/// <summary>
		/// Loads all rows from the TagMap table where the associated record is in a category
		/// </summary>
		private void LoadTagMapTable(OleDbConnection conn)
		{
			string sql =
				"SELECT c.* " +
				"FROM CV_Categories a, CV_Videos b, CV_TagMaps c, CV_Tags d "+
				"WHERE a.ID=b.CategoryID " +
				"AND b.ID=c.VideoID " +
                "AND c.TagID=d.ID;";
			// The joins keep only maps whose record has a category and whose tag exists, so
			// orphaned maps are never loaded.
			conn.Fill(dsLib, dsLib.CV_TagMaps.TableName, sql);
		}

        /// <summary>
        /// Loads all rows from the TagMap table where the tag map is associated with the record and the associated record is in a category
        /// </summary>
        private void LoadTagMapTable(OleDbConnection conn, int recordId)
        {
            string sql =
                "SELECT c.* " +
                "FROM CV_Categories a, CV_Videos b, CV_TagMaps c, CV_Tags d " +
                "WHERE a.ID=b.CategoryID " +
                "AND b.ID=c.VideoID " +
                "AND c.TagID=d.ID " +
                "AND c.VideoID=" + recordId + ";";
            conn.Fill(dsLib, dsLib.CV_TagMaps.TableName, sql);
        }

        /// <summary>
        /// Inserts tag maps to the destinationId record with tags from the sourceId record.
        /// </summary>
        private void CopyRecordTags(OleDbConnection conn, int sourceId, int destinationId)
        {
            // get a list of tags from the source record, in ascending order of tag id
            var tags = (from tm in dsLib.CV_TagMaps where tm.VideoID == sourceId select tm.TagID).Distinct().OrderBy(t=>t).ToList();

            // create a transaction parameter
            OleDbTransactionParameter parameter = new OleDbTransactionParameter();
            foreach(int tagId in tags)
            {
                OleDbTransactionParameter.OleDbTransactionParameterItem tran = new OleDbTransactionParameter.OleDbTransactionParameterItem();

                tran.SqlStatement = "INSERT INTO CV_TagMaps (TagID, VideoID) VALUES (@tagId, @recordId);";
                tran.Parameters.Add(new OleDbParameter("@tagId", tagId));
                tran.Parameters.Add(new OleDbParameter("@recordId", destinationId));
                parameter.Items.Add(tran);
            }


            // execute the insertion in a transaction
            conn.ExecuteNonQuery(parameter);
        }

        /// <summary>
        /// Deletes tags with the specified tag IDs
        /// </summary>
        private void DeleteTags(OleDbConnection conn, List<int> tagIds)
        {
            // create a transaction parameter
            OleDbTransactionParameter parameter = new OleDbTransactionParameter();
            // Distinct prevents issuing the same delete twice when the list repeats an id.
            foreach (int tagId in tagIds.Distinct())
            {
                OleDbTransactionParameter.OleDbTransactionParameterItem tran = new OleDbTransactionParameter.OleDbTransactionParameterItem();
                tran.SqlStatement = "DELETE FROM CV_Tags WHERE ID=@tagId";
                tran.Parameters.Add(new OleDbParameter("@tagId", tagId));
                parameter.Items.Add(tran);
            }
            conn.ExecuteNonQuery(parameter);
        }

        /// <summary>
        /// Finds empty tags (these are tags with empty titles) and deletes them from the database.
        /// </summary>
        private void DeleteTagsEmpty(OleDbConnection conn)
        {            
            // populate the tagIds list with tag ids of tags with empty titles
            List<int> tagIds = new List<int>();
            try
            {
                conn.Open();

                // for each tag with an empty title...
                string strSql = "SELECT ID FROM CV_Tags WHERE TagTitle IS NULL OR TagTitle='';";
                using (IDbCommand cmd = new OleDbCommand(strSql, conn))
                {
                    using (IDataReader dr = cmd.ExecuteReader())
                    {
                        while (dr.Read())
                        {
                            int tagId = dr.GetValue<int>(0);
                            tagIds.Add(tagId);
                            // Each scan stops after MAX_DELETE_COUNT ids, so one TidyTags call
                            // removes at most that many rows per step, and a large backlog needs
                            // repeated calls.
                            if (tagIds.Count >= MAX_DELETE_COUNT)
                                break;                        
                        }
                    }
                }
            }
            finally
            {
                // The reader and the connection are closed before DeleteTags runs, so the deletes
                // never share the connection with an open reader.
                conn.Close();
            }

            // delete the tags if any
            if (tagIds.Count > 0)
                DeleteTags(conn, tagIds);
        }


        /// <summary>
        /// Finds and deletes tags without any records being associated with.
        /// </summary>
        private void DeleteTagsNotReferenced(OleDbConnection conn)
        {
            // populate the tagIds list with tag ids of tags without records
            List<int> tagIds = new List<int>();
            try
            {
                conn.Open();

                // for each tag without any tag maps...
                string strSql = "SELECT a.ID FROM CV_Tags a LEFT OUTER JOIN CV_TagMaps b ON b.TagID=a.ID WHERE b.TagID IS NULL;";
                using (IDbCommand cmd = new OleDbCommand(strSql, conn))
                {
                    using (IDataReader dr = cmd.ExecuteReader())
                    {
                        while (dr.Read())
                        {
                            int tagId = dr.GetValue<int>(0);
                            tagIds.Add(tagId);
                            if (tagIds.Count >= MAX_DELETE_COUNT)
                                break;                        
                        }
                    }
                }
            }
            finally
            {
                conn.Close();
            }

            // delete the tags if any
            if (tagIds.Count > 0)
                DeleteTags(conn, tagIds);
        }

        /// <summary>
        /// Deletes tag maps with the specified tag map IDs.
        /// </summary>
        private void DeleteTagMaps(OleDbConnection conn, List<int> tagMapIds)
        {
            // create a transaction parameter
            OleDbTransactionParameter parameter = new OleDbTransactionParameter();
            // Duplicate ids are collapsed so that each map is deleted once.
            foreach (int tagMapId in tagMapIds.Distinct())
            {
                OleDbTransactionParameter.OleDbTransactionParameterItem tran = new OleDbTransactionParameter.OleDbTransactionParameterItem();
                tran.SqlStatement = "DELETE FROM CV_TagMaps WHERE ID=@tagMapId";
                tran.Parameters.Add(new OleDbParameter("@tagMapId", tagMapId));
                parameter.Items.Add(tran);
            }
            conn.ExecuteNonQuery(parameter);
        }

        /// <summary>
        /// Deletes any tagmaps that refer to non-existent tags. Tag maps must refer to records and tags in the same database.
        /// </summary>
        private void DeleteTagMapsWithoutTag(OleDbConnection conn)
        {
            // populate the tagMapIds list with ids of tag maps without tags
            List<int> tagMapIds = new List<int>();
            try
            {
                conn.Open();

                // for each tag map where the tag is not in db...
                string strSql = "SELECT a.ID FROM CV_TagMaps a LEFT OUTER JOIN CV_Tags b ON b.ID=a.TagID WHERE b.ID IS NULL;";
                using (IDbCommand cmd = new OleDbCommand(strSql, conn))
                {
                    using (IDataReader dr = cmd.ExecuteReader())
                    {
                        while (dr.Read())
                        {
                            int tagMapId = dr.GetValue<int>(0);
                            tagMapIds.Add(tagMapId);
                            if (tagMapIds.Count >= MAX_DELETE_COUNT)
                                break;                        
                        }
                    }
                }
            }
            finally
            {
                conn.Close();
            }

            // delete the tag maps if any
            if (tagMapIds.Count > 0)
                DeleteTagMaps(conn, tagMapIds);
        }

        /// <summary>
        /// Deletes any tagmaps that refer to non-existent records. Tag maps must refer to records and tags in the same database.
        /// </summary>
        private void DeleteTagMapsWithoutRecord(OleDbConnection conn)
        {
            // populate the tagMapIds list with ids of tag maps without records
            List<int> tagMapIds = new List<int>();
            try
            {
                conn.Open();

                // for each tag map where the record is not in db...
                string strSql = "SELECT a.ID FROM CV_TagMaps a LEFT OUTER JOIN CV_Videos b ON b.ID=a.VideoID WHERE b.ID IS NULL;";
                using (IDbCommand cmd = new OleDbCommand(strSql, conn))
                {
                    using (IDataReader dr = cmd.ExecuteReader())
                    {
                        while (dr.Read())
                        {
                            int tagMapId = dr.GetValue<int>(0);
                            tagMapIds.Add(tagMapId);
                            if (tagMapIds.Count >= MAX_DELETE_COUNT)
                                break;
                        }
                    }
                }
            }
            finally
            {
                conn.Close();
            }

            // delete the tag maps if any
            if (tagMapIds.Count > 0)
                DeleteTagMaps(conn, tagMapIds);
        }

		/// <summary>
		/// Count the number of all records in the library
		/// </summary>
		/// <returns>The number of all records</returns>
		public int CountTotal()
		{
			// This counts the CV_Videos rows currently in dsLib, which can differ from the
			// database count.
			return dsLib.CV_Videos.Count();
		}

		/// <summary>
		/// Count the number of audios and videos in the library
		/// </summary>
		/// <returns>The number of audios and videos</returns>
		public int CountAudiosAndVideos()
		{
            using (Database db = new Database())
            {
                db.DataSource = DatabaseFilePath;
                // The connection is opened read-only because this method only counts rows.
                db.IsReadOnly = true;
                OleDbConnection conn = db.DataConnection;
                // The enum values are formatted as integers directly into the SQL, and both audio
                // and video types are counted.
                string sqlCountAVs = string.Format("SELECT COUNT(*) FROM CV_Videos " +
                    "WHERE ObjectTypeID={0} OR ObjectTypeID={1};",
                    (int)RecordObjectType.Video, (int)RecordObjectType.Audio);
                return conn.ExecuteScalar<int>(sqlCountAVs);
            }
		}


		/// <summary>
		/// Count the number of synced audios and videos in the library
		/// </summary>
		/// <returns>The number of synced audios and videos</returns>
		public int CountSyncedAudiosAndVideos()
		{
            using (Database db = new Database())
            {
                db.DataSource = DatabaseFilePath;
                db.IsReadOnly = true;
                OleDbConnection conn = db.DataConnection;
                // This counts only audio and video records that have a non-empty HomeURL and
                // HomeEmbeddedLink and pass both HomeStatus checks against the PublishedPublic and
                // PublishingCompleted values.
                string sqlCountAVs = string.Format("SELECT COUNT(*) FROM CV_Videos " +
                    "WHERE (ObjectTypeID={0} OR ObjectTypeID={1}) " +
                    "AND (HomeURL IS NOT NULL) AND (HomeURL <> '') " +
                    "AND (HomeEmbeddedLink IS NOT NULL) AND (HomeEmbeddedLink <> '') " +
                    "AND ((HomeStatus\\{2}) MOD 2 = 1) " +
                    "AND ((HomeStatus\\{3}) MOD 2 = 1);",
                    (int)RecordObjectType.Video, (int)RecordObjectType.Audio,
                    (int)WebPublishingStatus.PublishedPublic, (int)WebPublishingStatus.PublishingCompleted);
                return conn.ExecuteScalar<int>(sqlCountAVs);
            }
		}
	}
}
