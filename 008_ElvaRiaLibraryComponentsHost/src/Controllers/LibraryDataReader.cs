/*
 * Reads a library of categories, records and chapters out of a database file through OleDb and
 * turns each row into a LibraryCategoryData, LibraryRecordData or LibraryChapterData. The explicit
 * ILibraryDataReader methods forward to private query methods. Each query method opens its own
 * read-only Database on DatabaseFilePath, runs one SELECT, maps rows through a shared Get...Model
 * helper and closes the connection in a finally block, so no connection outlives a call.
 * DatabaseFilePath is read each time a query builds its Database, so a new path applies from the
 * next call on. The constructor computes a mask of every LibraryFileStatus flag that chapter rows
 * are filtered through, and a ServiceContainer chained to the caller's provider backs
 * IServiceProvider until disposal.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using System.IO;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Data;

namespace ElvaRia.Library.Components.Host.Controllers
{
    internal class LibraryDataReader : IDisposable, IServiceProvider, ILibraryDataReader
    {
        /// <summary>
        /// Guards Dispose(bool) so the container is disposed at most once, whichever of Dispose or
        /// the finalizer runs first.
        /// </summary>
        private bool disposed = false;
        /// <summary>
        /// Created in the constructor with the caller's provider as its parent, so lookups for
        /// types not added here fall through to that parent.
        /// </summary>
        private ServiceContainer services;
        private string databaseFilePath;
        /// <summary>
        /// Bitwise OR of every LibraryFileStatus value, computed once in the constructor;
        /// GetChapterModel masks stored FileStatus values with it.
        /// </summary>
        private LibraryFileStatus allFileStatus;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Both the public Dispose and the finalizer dispose the container; any exception it throws
        /// is swallowed, so the object is marked disposed either way.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (false == this.disposed)
            {
                try { this.services.Dispose(); }
                catch { }

                this.disposed = true;
            }
        }

        /// <summary>
        /// Forwards to the container, which answers from its own services and otherwise asks the
        /// parent provider; returns null when there is no container.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (null != this.services)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        LibraryCategoryData ILibraryDataReader.GetCategory(int categoryId)
        {
            return this.GetCategoryFromDatabase(categoryId);
        }

        LibraryCategoryData[] ILibraryDataReader.GetChildCategories(int categoryId)
        {
            return this.GetChildCategoriesFromDatabase(categoryId);
        }

        LibraryRecordData[] ILibraryDataReader.GetChildRecords(int categoryId)
        {
            return this.GetChildRecordsFromDatabase(categoryId);
        }

        LibraryRecordData ILibraryDataReader.GetRecord(int recordId)
        {
            return this.GetRecordFromDatabase(recordId);
        }

        LibraryChapterData[] ILibraryDataReader.GetChildChapters(int recordId)
        {
            return this.GetChildChaptersFromDatabase(recordId);
        }

        LibraryChapterData ILibraryDataReader.GetChapter(int chapterId)
        {
            return this.GetChapterFromDatabase(chapterId);
        }

        int[] ILibraryDataReader.GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus)
        {
            // The enum's integer value becomes the divisor in the SQL bit test; the resulting list
            // of IDs is then copied to an array.
            var fileStatus = (int)libraryFileStatus;
            var process = this.GetRecordIdsByLibraryFileStatus(fileStatus);
            return process.ToArray();
        }

        public String DatabaseFilePath
        {
            get
            {
                return this.databaseFilePath;
            }

            set
            {
                // Null or empty paths raise ArgumentException; any other value is stored as an
                // absolute path.
                if (String.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Database file path cannot be empty.");
                }

                // The stored path is already absolute while value may be relative, so a relative
                // value is resolved again even when it names the stored file, with the same
                // result.
                if (this.databaseFilePath != value)
                {
                    // Relative paths resolve against the process's current directory: data\lib.mdb
                    // set while the current directory is C:\app is stored as C:\app\data\lib.mdb.
                    this.databaseFilePath = Path.GetFullPath(value);
                }
            }
        }

        public LibraryDataReader(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // The mask depends only on the enum's defined values, so it is computed here once
            // rather than for every row.
            this.allFileStatus = this.GetAllFileStatus();
        }

        ~LibraryDataReader()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Starts from zero and ORs in each value Enum.GetValues returns; with members 1, 2 and 4,
        /// for example, the result is 7, and a member of value 0 adds nothing.
        /// </summary>
        private LibraryFileStatus GetAllFileStatus()
        {
            var allFileStatus = (LibraryFileStatus)0;
            var fileStatusSet = Enum.GetValues(typeof(LibraryFileStatus)).Cast<LibraryFileStatus>().ToList();

            foreach (var fileStatus in fileStatusSet)
            {
                allFileStatus |= fileStatus;
            }

            return allFileStatus;
        }

        /// <summary>
        /// Maps the reader's current row by column name without advancing it, so every SELECT that
        /// uses it must include ID, ParentID and CategoryTitle.
        /// </summary>
        private LibraryCategoryData GetCategoryModel(IDataReader reader)
        {
            var id = reader.GetValue<int>("ID");
            var parentId = reader.GetValue<int>("ParentID");
            var title = reader.GetValue<String>("CategoryTitle");

            var process = new LibraryCategoryData()
                          {
                              Id = id,
                              ParentId = parentId,
                              Title = title
                          };
            return process;
        }

        /// <summary>
        /// ObjectTypeID goes to ObjectType and CategoryID to ParentId; the tracking code is taken
        /// from HomeURL only when it is non-empty, and TrackingCode stays null otherwise.
        /// </summary>
        private LibraryRecordData GetRecordModel(IDataReader reader)
        {
            var id = reader.GetValue<int>("ID");
            var expectedObjectType = reader.GetValue<int>("ObjectTypeID");
            var parentId = reader.GetValue<int>("CategoryID");
            var title = reader.GetValue<String>("VideoTitle");
            var url = reader.GetValue<String>("HomeURL");
            var trackingCode = String.IsNullOrEmpty(url) ? null : LinkController.GetTrackingCode(url);

            var process = new LibraryRecordData()
                          {
                              Id = id,
                              ObjectType = expectedObjectType,
                              ParentId = parentId,
                              Title = title,
                              TrackingCode = trackingCode
                          };
            return process;
        }

        private LibraryChapterData GetChapterModel(IDataReader reader)
        {
            var id = reader.GetValue<int>("ID");
            var parentId = reader.GetValue<int>("VideoID");
            var title = reader.GetValue<String>("ChapterTitle");
            var fileExtension = reader.GetValue<String>("FileExtension");
            var checksum = reader.GetValue<String>("Checksum");
            var fileStatus = reader.GetValue<int>("FileStatus");

            // Drops stored bits that no LibraryFileStatus member covers before the cast: with a
            // mask of 7, a stored 13 (binary 1101) becomes 5 (binary 0101).
            fileStatus &= (int)this.allFileStatus;

            var process = new LibraryChapterData()
                          {
                              Checksum = checksum,
                              FileExtension = fileExtension,
                              FileStatus = (LibraryFileStatus)fileStatus,
                              Id = id,
                              ParentId = parentId,
                              Title = title
                          };
            return process;
        }

        /// <summary>
        /// Returns the model for the first row the SELECT yields, or null when no category has the
        /// ID.
        /// </summary>
        private LibraryCategoryData GetCategoryFromDatabase(int categoryId)
        {
            using (var database = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var connection = database.DataConnection;
                var selectCommandText = String.Format(
                    "SELECT a.ID, a.ParentID, a.CategoryTitle FROM CV_Categories a WHERE a.ID={0};",
                    categoryId);

                try
                {
                    connection.Open();
                    using (var selectCommand = new OleDbCommand(selectCommandText, connection))
                    using (var reader = selectCommand.ExecuteReader())
                    {
                        // Returning from inside the using blocks still runs the finally, so the
                        // connection is closed on a hit, on a miss and when the query throws.
                        if (reader.Read())
                        {
                            return this.GetCategoryModel(reader);
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }

                return null;
            }
        }

        /// <summary>
        /// Lists categories whose ParentID equals the given ID, sorted by title with ID breaking
        /// ties; an ID with no children gives an empty array, not null.
        /// </summary>
        private LibraryCategoryData[] GetChildCategoriesFromDatabase(int categoryId)
        {
            var dataSet = new List<LibraryCategoryData>();

            using (var database = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var connection = database.DataConnection;
                var selectCommandText = String.Format(
                    "SELECT a.ID, a.ParentID, a.CategoryTitle FROM CV_Categories a WHERE a.ParentID={0} ORDER BY a.CategoryTitle, a.ID;",
                    categoryId);

                try
                {
                    connection.Open();
                    using (var selectCommand = new OleDbCommand(selectCommandText, connection))
                    using (var reader = selectCommand.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var dataItem = this.GetCategoryModel(reader);
                            dataSet.Add(dataItem);
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }

                return dataSet.ToArray();
            }
        }

        /// <summary>
        /// The join on CV_Categories returns only videos whose CategoryID matches an existing
        /// category row; results are ordered by VideoTitle, then ID.
        /// </summary>
        private LibraryRecordData[] GetChildRecordsFromDatabase(int categoryId)
        {
            var dataSet = new List<LibraryRecordData>();

            using (var database = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var connection = database.DataConnection;
                var selectCommandText = String.Format(
                    "SELECT b.ID, b.CategoryID, b.VideoTitle, b.ObjectTypeID, b.HomeURL FROM CV_Categories a, CV_Videos b WHERE a.ID=b.CategoryID AND a.ID={0} ORDER BY b.VideoTitle, b.ID;",
                    categoryId);

                try
                {
                    connection.Open();
                    using (var selectCommand = new OleDbCommand(selectCommandText, connection))
                    using (var reader = selectCommand.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var dataItem = this.GetRecordModel(reader);
                            dataSet.Add(dataItem);
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }

                return dataSet.ToArray();
            }
        }

        /// <summary>
        /// Same join as GetChildRecordsFromDatabase, filtered on the video's ID, so a video whose
        /// category row is absent yields null, just like an unknown ID.
        /// </summary>
        private LibraryRecordData GetRecordFromDatabase(int recordId)
        {
            using (var database = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var connection = database.DataConnection;
                var selectCommandText = String.Format(
                    "SELECT b.ID, b.CategoryID, b.VideoTitle, b.ObjectTypeID, b.HomeURL FROM CV_Categories a, CV_Videos b WHERE a.ID=b.CategoryID AND b.ID={0};",
                    recordId);

                try
                {
                    connection.Open();
                    using (var selectCommand = new OleDbCommand(selectCommandText, connection))
                    using (var reader = selectCommand.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            return this.GetRecordModel(reader);
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }

                return null;
            }
        }

        /// <summary>
        /// Joins categories, videos and chapters, so only chapters of a video with an existing
        /// category are read; rows are ordered by ChapterNumber, then title, then ID, though
        /// ChapterNumber itself is not mapped.
        /// </summary>
        private LibraryChapterData[] GetChildChaptersFromDatabase(int recordId)
        {
            var dataSet = new List<LibraryChapterData>();

            using (var database = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var connection = database.DataConnection;
                var selectCommandText = String.Format(
                    "SELECT c.ID, c.VideoID, c.ChapterTitle, c.FileExtension, c.Checksum, c.FileStatus FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ID={0} ORDER BY c.ChapterNumber, c.ChapterTitle, c.ID;",
                    recordId);

                try
                {
                    connection.Open();
                    using (var selectCommand = new OleDbCommand(selectCommandText, connection))
                    using (var reader = selectCommand.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var dataItem = this.GetChapterModel(reader);
                            dataSet.Add(dataItem);
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }

                return dataSet.ToArray();
            }
        }

        /// <summary>
        /// Returns null both when the chapter ID is unknown and when the chapter's video, or that
        /// video's category, drops out of the join.
        /// </summary>
        private LibraryChapterData GetChapterFromDatabase(int chapterId)
        {
            using (var database = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var connection = database.DataConnection;
                var selectCommandText = String.Format(
                    "SELECT c.ID, c.VideoID, c.ChapterTitle, c.FileExtension, c.Checksum, c.FileStatus FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND c.ID={0};",
                    chapterId);

                try
                {
                    connection.Open();
                    using (var selectCommand = new OleDbCommand(selectCommandText, connection))
                    using (var reader = selectCommand.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            return this.GetChapterModel(reader);
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }

                return null;
            }
        }

        /// <summary>
        /// Returns IDs in whatever order the database yields them, since the SELECT has no ORDER
        /// BY.
        /// </summary>
        private List<int> GetRecordIdsByLibraryFileStatus(int fileStatus)
        {
            var dataSet = new List<int>();

            using (var database = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
            {
                var connection = database.DataConnection;
                // The C# escape puts a single backslash into the SQL, read as integer division, so
                // (FileStatus\N) MOD 2 = 1 holds when the bit of value N is set, for N a single
                // flag. With FileStatus 6 and N 2, 6\2 is 3 and 3 MOD 2 is 1, so the chapter
                // matches; with N 1, 6 MOD 2 is 0 and it does not. The test runs on the raw
                // column, without the allFileStatus mask.
                var selectCommandText = String.Format(
                    "SELECT DISTINCT c.VideoID FROM CV_Categories a, CV_Videos b, CV_VideoChapters c WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND (FileStatus\\{0}) MOD 2 = 1;",
                    fileStatus);

                try
                {
                    connection.Open();
                    using (var selectCommand = new OleDbCommand(selectCommandText, connection))
                    using (var reader = selectCommand.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // DISTINCT yields each video once even when several of its chapters
                            // match, and the ID is read by ordinal because it is the only column
                            // selected.
                            var recordId = reader.GetValue<int>(0);
                            dataSet.Add(recordId);
                        }
                    }
                }
                finally
                {
                    connection.Close();
                }
            }

            return dataSet;
        }
    }
}
