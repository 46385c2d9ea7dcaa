/*
 * Loads and holds chapter and record identifiers for video records flagged as synchronized in a
 * local OLE DB database file, and computes chapter checksums on demand. The static factory builds
 * the manager and sets the database file and binary directory paths it reads.
 * InitializeLibraryData runs one chapter query and four record queries and replaces the held
 * dictionary and list; each data accessor loads them lazily under dataAccessToken if not yet
 * loaded. Once InitializeData has subscribed to the data change monitor, each new data stamp
 * reloads the data under the same token.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
  using System.ComponentModel.Design;
  using System.Runtime.InteropServices;
  using System.Threading;

  using ElvaRia.Data.Data.Enums;
  using ElvaRia.Data.Local;
  using ElvaRia.Upload.Accelerate.DataContracts;
  using ElvaRia.Upload.Accelerate.Extensions;
  using ElvaRia.Upload.Components;
  using ElvaRiaPackageUtil;

  /// <summary>
  /// Provides static factory methods to handle library information provider.
  /// </summary>
  public static class LibraryInfoMangerFactory
  {
    /// <summary>
    /// Creates a local library information manager.
    /// </summary>
    /// <param name="parentProvider">The object to provide defined services.</param>
    /// <param name="databaseFilePath">The file path to database file.</param>
    /// <param name="binaryDirPath">The directory path to library binary files.</param>
    /// <returns>Library information manager.</returns>
    public static ILibraryInfoManager CreateLocalLibraryInfoManager(IServiceProvider parentProvider, string databaseFilePath, string binaryDirPath)
    {
      // The paths are set by the object initializer after the constructor runs; the constructor
      // reads no file, so the database is first touched when data is requested.
      return new LocalLibraryInfoManager(parentProvider)
          {
            DatabaseFilePath = databaseFilePath,
            BinaryDirPath = binaryDirPath
          };
    }
  }

  /// <summary>
  /// Provide local implementation for library information manager.
  /// </summary>
  internal class LocalLibraryInfoManager : IDisposable, IServiceProvider, ILibraryInfoManager
  {
    /// <summary>
    /// Stores disposal status.
    /// </summary>
    private bool disposed;
    /// <summary>
    /// Stores defined services
    /// </summary>
    private ServiceContainer services;

    /// <summary>
    /// Token passed to ThreadSafeAccessor that guards chapterList, recordIdList, dataInitialized
    /// and the stamp fields; the accessors, the checksum lookup and the reload on data change all
    /// take it.
    /// </summary>
    private int dataAccessToken;
    /// <summary>
    /// Becomes true only at the end of a full load, so a load that throws part way leaves it false
    /// and the next accessor call tries again.
    /// </summary>
    private bool dataInitialized;

    /// <summary>
    /// Separate token, so that subscribing to the monitor is guarded apart from the data load.
    /// </summary>
    private int monitorAccessToken;
    /// <summary>
    /// Prevents a second subscription, which would run the reload twice for each event.
    /// </summary>
    private bool monitorRegistered;

    /// <summary>
    /// Stamp of the last change event that caused a reload; it stays Guid.Empty until then, and
    /// GetDataStamp returns it.
    /// </summary>
    private Guid lastDataStamp;
    /// <summary>
    /// Not set in the constructor, so it starts at DateTime.MinValue, and the first event passes
    /// the past-event check.
    /// </summary>
    private DateTime lastStampTime;
    /// <summary>
    /// Synchronized chapters keyed by chapter id; checksums computed later are stored on these
    /// entries, and a reload replaces them with what the database holds.
    /// </summary>
    private Dictionary<int, LibraryVideoChapterInfo> chapterList;
    private List<int> recordIdList;

    #region Public Properties

    public string DatabaseFilePath { get; set; }

    public string BinaryDirPath { get; set; }

    #endregion

    #region Construction/Destruction

    /// <summary>
    /// Initializes an instance of the <see cref="LocalLibraryInfoManager"/>
    /// class.
    /// </summary>
    /// <param name="parentProvider">The object to provide defined services.</param>
    public LocalLibraryInfoManager(IServiceProvider parentProvider)
    {
      services = new ServiceContainer(parentProvider);
      dataAccessToken = 0;
      dataInitialized = false;
      monitorAccessToken = 0;
      monitorRegistered = false;
      lastDataStamp = Guid.Empty;

      chapterList = null;
    }

    /// <summary>
    /// Destructs an instance of <see cref="LocalLibraryInfoManager"/>
    /// class.
    /// </summary>
    ~LocalLibraryInfoManager()
    {
      this.Dispose(false);
    }

    #endregion

    #region Helper Methods

    private void InitializeLibraryData()
    {
      // The chapter dictionary is replaced first; if a later query throws, the new chapters stay
      // while recordIdList and dataInitialized keep their old values.
      chapterList = GetSyncRecordChapterList();

      var idList = new List<int>();
      // This local hides the field of the same name, which is assigned only after all four queries
      // succeed.
      List<int> recordIdList = null;

      //// Sync and uploaded and cached
      recordIdList = GetSyncRecordList(true, true, true);
      // All four queries require the synchronized flag and fix the uploaded and cached tests to
      // different values, so no record matches two of them; the list is grouped by combination and
      // sorted by title, then id, within each group.
      idList.AddRange(recordIdList);

      //// Sync and uploaded and not cached
      recordIdList = GetSyncRecordList(true, true, false);
      idList.AddRange(recordIdList);

      //// Sync and not uploaded and cached
      recordIdList = GetSyncRecordList(true, false, true);
      idList.AddRange(recordIdList);

      //// Sync and not uploaded and not cached
      recordIdList = GetSyncRecordList(true, false, false);
      idList.AddRange(recordIdList);

      this.recordIdList = idList;
      dataInitialized = true;
    }

    private void RegisterMonitor()
    {
      //// Register to watch on Data Change Monitor
      var dataMonitor = services.GetService<IDataChangeMonitor>();
      dataMonitor.DataChanged += new EventHandler<DataChangedEventArgs>(dataChangeMonitor_DataChanged);
    }

    /// <summary>
    /// Retrieves library chapter list which has synchronized flag set and dictionary
    /// key is chapter id.
    /// </summary>
    /// <returns>A dictionary whose key is the chapter id and value the library video chapter info</returns>
    private Dictionary<int, LibraryVideoChapterInfo> GetSyncRecordChapterList()
    {
      var chapterList = new Dictionary<int, LibraryVideoChapterInfo>();

      using (var cv = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
      {
        // (HomeStatus \ flag) MOD 2 = 1 tests one bit with integer division: for a flag of 4 and
        // HomeStatus 6, 6 \ 4 is 1 and 1 MOD 2 is 1, so the flag counts as set. The categories
        // join leaves out videos without a matching category.
        string sql = string.Format("SELECT b.ID, b.VideoTitle, c.ID"
            + ", c.ChapterNumber, c.ChapterTitle"
            + ", c.FileSize, c.FileExtension, c.Checksum"
            + " FROM CV_Categories a, CV_Videos b, CV_VideoChapters c"
            + " WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ObjectTypeID=1"
            + " AND (b.HomeStatus \\ {0}) MOD 2 = 1;"
            , (int)LibraryVideoHomeStatus.Synchronized
            );

        try
        {
          // The finally block closes the connection even when the query fails, and swallows any
          // error from closing, so the query's own exception is the one that propagates.
          cv.DataConnection.Open();

          using (var cmd = new System.Data.OleDb.OleDbCommand(sql, cv.DataConnection))
          {
            using (var reader = cmd.ExecuteReader())
            {
              ReadChapters(reader, chapterList);
            }
          }
        }
        finally
        {
          try { cv.DataConnection.Close(); }
          catch { /* Nothing to do... */ }
        }
      }

      return chapterList;
    }

    /// <summary>
    /// Reads the rows of the synced chapter query (record id, record title, chapter id, number,
    /// title, size in KB, extension, checksum) into the chapter list.
    /// </summary>
    internal static void ReadChapters(System.Data.IDataReader reader, Dictionary<int, LibraryVideoChapterInfo> chapterList)
    {
      // The size column holds kilobytes; a stored 500 gives 500 * 1024 = 512000 bytes, and the
      // long multiplier keeps large sizes from overflowing int.
      var FileSizeMultiplier = 1024L; //kb

      while (reader.Read())
      {
        var recordId = reader.GetValue<int>(0);
        var recordTitle = reader.GetValue<string>(1);

        var chapterId = reader.GetValue<int>(2);
        var chapterNumber = reader.GetValue<int>(3);
        var chapterTitle = reader.GetValue<string>(4);

        var chapterBinarySize = FileSizeMultiplier * reader.GetValue<int>(5);

        var chapterBinaryExtension = reader.GetValue<string>(6);
        // Extensions are lower-cased, so later comparisons do not depend on stored case; null or
        // empty values stay as read.
        if (!string.IsNullOrEmpty(chapterBinaryExtension))
        {
          chapterBinaryExtension = chapterBinaryExtension.ToLower();
        }

        // Checksum is nullable; an entry without a value is filled later by
        // GetChapterChecksumById.
        var chapterBinaryChecksum = reader.GetGuidValue(7);

        var recordInfo = new LibraryVideoInfo
        {
          Id = recordId,
          Title = recordTitle,
        };

        var chapterInfo = new LibraryVideoChapterInfo
        {
          Record = recordInfo,
          Checksum = chapterBinaryChecksum,
          Extension = chapterBinaryExtension,
          Id = chapterId,
          Number = chapterNumber,
          Size = chapterBinarySize,
          Title = chapterTitle
        };

        // Dictionary.Add throws on a repeated chapter id, which aborts the whole load.
        chapterList.Add(chapterId, chapterInfo);
      }
    }

    private string GenerateSqlStatement(bool sync, bool uploaded, bool cached)
    {
      // Each of the three bit tests is fixed to 1 or 0 by its argument; DISTINCT turns the one row
      // per chapter from the chapter join into one row per record.
      var sql = string.Format("SELECT DISTINCT b.ID, b.VideoTitle"
          + " FROM CV_Categories a, CV_Videos b, CV_VideoChapters c"
          + " WHERE a.ID=b.CategoryID AND b.ID=c.VideoID AND b.ObjectTypeID=1"
          + " AND (b.HomeStatus \\ {0}) MOD 2 = {1}"
          + " AND (b.HomeStatus \\ {2}) MOD 2 = {3}"
          + " AND (b.HomeStatus \\ {4}) MOD 2 = {5}"
          + " ORDER BY b.VideoTitle, b.ID;"
          , (int)LibraryVideoHomeStatus.Synchronized, sync ? 1 : 0
          , (int)LibraryVideoHomeStatus.Uploaded, uploaded ? 1 : 0
          , (int)LibraryVideoHomeStatus.Cached, cached ? 1 : 0
          );

      return sql;
    }

    /// <summary>
    /// Returns record list from the database file.
    /// </summary>
    /// <param name="sync">
    /// Determines whether the video object is required to synchronize.
    /// </param>
    /// <param name="uploaded">
    /// Determines whether the video object is uploaded.
    /// </param>
    /// <param name="cached">
    /// Determines whether the video object is cached.
    /// </param>
    /// <returns>
    /// A list of matching record.
    /// </returns>
    private List<int> GetSyncRecordList(bool sync, bool uploaded, bool cached)
    {
      var recordIdList = new List<int>();

      var sql = GenerateSqlStatement(sync, uploaded, cached);

      using (var cv = new Database() { IsReadOnly = true, DataSource = this.DatabaseFilePath })
      {
        try
        {
          cv.DataConnection.Open();
          using (var cmd = new System.Data.OleDb.OleDbCommand(sql, cv.DataConnection))
          {
            using (var reader = cmd.ExecuteReader())
            {
              ReadRecordIds(reader, recordIdList);
            }
          }
        }
        finally
        {
          try { cv.DataConnection.Close(); }
          catch { /* Nothing to do... */ }
        }
      }

      return recordIdList;
    }

    internal static void ReadRecordIds(System.Data.IDataReader reader, List<int> recordIdList)
    {
      while (reader.Read())
      {
        var videoId = reader.GetValue<int>(0);
        recordIdList.Add(videoId);
      }
    }

    private int GetRecordIdByChapterId(int chapterId)
    {
      if (chapterList.ContainsKey(chapterId))
      {
        var recordInfo = chapterList[chapterId].Record;
        if (recordInfo != null)
        {
          return recordInfo.Id;
        }
      }

      // -1 is returned both for an unknown chapter id and for an entry without a record.
      return -1;
    }

    private Guid GetChapterChecksumById(int chapterId)
    {
      if (!chapterList.ContainsKey(chapterId))
      {
        return Guid.Empty;
      }

      var chapterInfo = chapterList[chapterId];

      Guid checksum = Guid.Empty;

      // A stored or already computed checksum is returned directly, so a file is hashed at most
      // once per load.
      if (chapterInfo.Checksum.HasValue)
      {
        checksum = chapterInfo.Checksum.Value;
      }
      else
      {
        var fileInfo = chapterInfo.GetFileInfo(this.BinaryDirPath);
        if (!fileInfo.Exists || fileInfo.Length <= 0)
        {
          var logger = services.GetService<ILogWriter>();
          logger.WriteLine(
              "{0} not exists.", fileInfo.Name
            );


          // Guid.Empty is kept for a missing or empty file, so later calls return it without
          // checking the disk until the next reload; it is not written to the database.
          chapterInfo.Checksum = new Guid?(Guid.Empty);
        }
        else
        {
          var cvStream = new ElvaRiaPackageUtil.CvReader.CvDecryptedFileStream(fileInfo.FullName);
          try
          {
            var cvCalc = services.GetService<CvCalculator>();
            // The hash is taken over the decrypted stream with the CvCalculator resolved from the
            // service container, and it is cached on the entry before the save is attempted.
            checksum = cvCalc.MD5Calc(cvStream);

            chapterInfo.Checksum = new Guid?(checksum);

            try
            {
              // Saving is best effort: a database failure is logged, and the computed checksum is
              // still returned.
              SaveChapterChecksum(chapterId, checksum);
            }
            catch (Exception ex)
            {
              var logger = services.GetService<ILogWriter>();
              logger.WriteError(ex, null, "{E6158490-5093-47D4-BCC0-824F3D847E5B}");
            }
          }
          finally
          {
            if (cvStream != null) cvStream.Dispose();
          }
        }
      }

      return checksum;
    }

    private void SaveChapterChecksum(int chapterId, Guid checksum)
    {
      // Unlike the readers, this connection is not marked read-only, because it writes the
      // Checksum column.
      using (var cv = new Database() { DataSource = this.DatabaseFilePath })
      {
        string sql = string.Format(
            "UPDATE CV_VideoChapters SET Checksum='{0}' WHERE ID={1}"
            , checksum.ToUpper(), chapterId
            );

        cv.ExecuteNonQuery(sql);
      }
    }

    #endregion

    #region ILibraryInfoManager Members

    void ILibraryInfoManager.InitializeData()
    {
      try
      {
        ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
        if (!dataInitialized)
        {
          InitializeLibraryData();
        }
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
      }

      try
      {
        ThreadSafeAccessor.AcquireAccess(ref monitorAccessToken);
        if (!monitorRegistered)
        {
          RegisterMonitor();
          monitorRegistered = true;
        }
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref monitorAccessToken);
      }
    }
    IEnumerable<int> ILibraryInfoManager.GetRecordIds()
    {
      try
      {
        ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
        if (!dataInitialized)
        {
          InitializeLibraryData();
        }

        // The held list itself is returned rather than a copy; a reload assigns a new list instead
        // of changing this one.
        return recordIdList;
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
      }
    }
    IDictionary<int, LibraryVideoChapterInfo> ILibraryInfoManager.GetChapters()
    {
      try
      {
        ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
        if (!dataInitialized)
        {
          InitializeLibraryData();
        }

        // The held dictionary itself is returned; a reload replaces the field, but checksum
        // lookups update its entries in place.
        return this.chapterList;
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
      }
    }
    Guid ILibraryInfoManager.GetChapterChecksum(int chapterId)
    {
      try
      {
        ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
        if (!dataInitialized)
        {
          InitializeLibraryData();
        }

        // The hash is computed while the data token is held, so other accessors and reloads wait
        // until it finishes.
        var retVal = GetChapterChecksumById(chapterId);

        return retVal;
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
      }
    }
    int ILibraryInfoManager.GetRecordId(int chapterId)
    {
      try
      {
        ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
        if (!dataInitialized)
        {
          InitializeLibraryData();
        }

        var recordId = GetRecordIdByChapterId(chapterId);

        return recordId;
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
      }
    }
    Guid ILibraryInfoManager.GetDataStamp()
    {
      try
      {
        ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
        // The stamp is read under the token the reload uses, and the reload sets it only after
        // loading, so it is never ahead of the data.
        return this.lastDataStamp;
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
      }
    }
    #endregion

    #region IServiceProvider Members

    object IServiceProvider.GetService(Type serviceType)
    {
      if (services != null)
      {
        return services.GetService(serviceType);
      }
      return null;
    }

    #endregion

    #region IDisposable Members

    public void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      if (!disposed)
      {
        try { services.Dispose(); }
        catch {/* Nothing to do... */}

        disposed = true;
      }
    }

    #endregion

    #region Event Handlers

    private void dataChangeMonitor_DataChanged(object sender, DataChangedEventArgs e)
    {
      // No timeout is passed here; if access is not reported, the event is skipped without
      // touching the data.
      var hasAccess = ElvaRia.Upload.Components.ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
      if (!hasAccess)
      {
        return;
      }

      try
      {
        try
        {
          var stampTime = e.StampTime;
          // Events with an earlier StampTime than the last applied one are ignored; an equal time
          // goes on to the stamp comparison.
          if (this.lastStampTime > stampTime)
          {
            //// it is a past event...just ignore...
            return;
          }

          var dataStamp = e.DataStamp;
          // A stamp equal to the last applied one means nothing has changed since that reload.
          if (this.lastDataStamp == dataStamp)
          {
            //// don't have to do anything at this point...
            return;
          }

          //// re-initialize video info...
          InitializeLibraryData();

          // Stamp and time are recorded only after a successful reload; if InitializeLibraryData
          // throws, the error is logged, and a later event with the same stamp retries the reload.
          this.lastStampTime = stampTime;
          this.lastDataStamp = dataStamp;
        }
        catch (Exception ex)
        {
          var logWriter = services.GetService<ILogWriter>();
          logWriter.WriteError(ex, null, "{D3DC1F53-E3B9-4C92-A11A-E785C02E576C}");
        }
      }
      finally
      {
        ElvaRia.Upload.Components.ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
      }
    }

    #endregion
  }
}
