/*
 * Answers deletion queries by passing them to an ILibraryContentDeleter obtained through
 * GetService on a service container built over the parent provider, and keeps a small per-record
 * file cache in the temp folder. IsBinaryReadyToDelete, IsBinaryDeleted and GetDeletionResult read
 * a record's cache file first, may answer from it depending on two flags, and otherwise ask the
 * deleter service and write the answer back. The other interface members forward unchanged with no
 * caching. Cache read and write failures are swallowed, so the service's answer is still returned.
 * cacheDirPath is fixed in the constructor and shared by every cache helper.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using System.Text.RegularExpressions;
using ElvaRia.Upload.Forms.BinaryContentDeletion.Data;
using DelLibCompLib = ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion {
  /// <summary>
  /// This class provides a local instance of DelLibCompLib::IDeleter which will forward
  /// requests to the remote instance stored in <paramref name="parentProvider"/>.  The
  /// local instance can be customised to cache responses to improve response-times.
  /// </summary>
  class RemoteLibraryContentDeleterController : IDisposable, IServiceProvider, DelLibCompLib.ILibraryContentDeleter {
    bool disposed;
    /// <summary>
    /// Container whose parent is parentProvider, so services not registered locally are looked up
    /// in the parent; it is disposed with this object.
    /// </summary>
    ServiceContainer services;
    /// <summary>
    /// When true, the three cached queries never contact the deleter service; a missing cache file
    /// yields false or null.
    /// </summary>
    bool useCacheDataOnly;
    /// <summary>
    /// Only a cached true short-circuits the two boolean queries; a cached false still goes to the
    /// service, and GetDeletionResult ignores this flag.
    /// </summary>
    bool useCacheWhenPossible;

    /// <summary>
    /// Relative to the user's temp path, see GetCacheDirPath.
    /// </summary>
    const string CACHE_DIR_NAME = @"ElvaRia\BinaryContentDeletion\DeletionResult";
    const string CACHE_FILE_EXTENSION = ".dat";
    string cacheDirPath;

    public RemoteLibraryContentDeleterController(IServiceProvider parentProvider) {
      services = new ServiceContainer(parentProvider);

      useCacheDataOnly = false;
      useCacheWhenPossible = false;
      // Creating the directory here means later saves and ClearCacheData can assume it exists.
      cacheDirPath = GetCacheDirPath();
    }

    #region IDisposable

    ~RemoteLibraryContentDeleterController() {
      Dispose(false);
    }

    public void Dispose() {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// The disposed flag makes repeated calls dispose the container only once; exceptions from that
    /// disposal are ignored.
    /// </summary>
    protected virtual void Dispose(bool disposing) {
      if (!disposed) {
        // Cleanup here.

        try {
          services.Dispose();
        } catch { }

        disposed = true;
      }
    }

    #endregion

    #region IServiceProvider

    object IServiceProvider.GetService(Type serviceType) {
      // Returns null rather than throwing when there is no container.
      return services != null ? services.GetService(serviceType) : null;
    }

    #endregion

    #region ILibraryContentDeleter

    bool DelLibCompLib::ILibraryContentDeleter.IsBinaryDeletionEnabled() {
      return this.GetService<DelLibCompLib::ILibraryContentDeleter>()
        .IsBinaryDeletionEnabled();
    }

    DelLibCompLib::LibraryContentDeletionState DelLibCompLib::ILibraryContentDeleter.GetState() {
      return this.GetService<DelLibCompLib::ILibraryContentDeleter>()
        .GetState();
    }

    int[] DelLibCompLib::ILibraryContentDeleter.GetProcessedRecordIds(int count) {
      return this.GetService<DelLibCompLib::ILibraryContentDeleter>()
        .GetProcessedRecordIds(count);
    }

    void DelLibCompLib::ILibraryContentDeleter.Delete(object state) {
      this.GetService<DelLibCompLib::ILibraryContentDeleter>()
        .Delete(state);
    }

    void DelLibCompLib::ILibraryContentDeleter.BeginDeletion(object state) {
      this.GetService<DelLibCompLib::ILibraryContentDeleter>().BeginDeletion(state);
    }

    void DelLibCompLib::ILibraryContentDeleter.EndDeletion() {
      this.GetService<DelLibCompLib::ILibraryContentDeleter>()
        .EndDeletion();
    }

    /// <summary>
    /// Example: flags off, no file, service returns true for record 7, so record_7.dat is written
    /// with BinaryReadyToDelete true; later, with UseCacheWhenPossible set, record 7 is answered
    /// from that file without calling the service.
    /// </summary>
    bool DelLibCompLib::ILibraryContentDeleter.IsBinaryReadyToDelete(int recordId) {
      RecordResultData fileRecord = null;

      // Read cached value.
      try {
        fileRecord = GetRecordDataFromCache(recordId);
      } catch { }

      // UseCacheDataOnly is checked first, so it wins when both flags are set.
      if (UseCacheDataOnly) {
        return fileRecord != null ? fileRecord.BinaryReadyToDelete : false;
      } else if (UseCacheWhenPossible && fileRecord != null && fileRecord.BinaryReadyToDelete) {
        return fileRecord.BinaryReadyToDelete;
      }

      // Get remote value.
      bool remoteData = this.GetService<DelLibCompLib::ILibraryContentDeleter>()
        .IsBinaryReadyToDelete(recordId);

      // Store local as a cache.
      try {
        // Only true answers are persisted; a false from the service leaves any existing file
        // untouched, even one that records true.
        if (remoteData) {
          if (fileRecord == null) {
            fileRecord = new RecordResultData() {
              Id = recordId,
              BinaryReadyToDelete = remoteData,
            };

            // Any save failure falls into the empty catch, and the service's value is still
            // returned.
            SaveRecordDataToCache(fileRecord);
          } else {
            if (fileRecord.BinaryReadyToDelete != remoteData) {
              fileRecord.BinaryReadyToDelete = remoteData;

              SaveRecordDataToCache(fileRecord);
            }
          }
        }
      } catch { }

      return remoteData;
    }

    /// <summary>
    /// Same pattern as IsBinaryReadyToDelete, but on BinaryDeleted; both fields live in the one
    /// file per record, and a loaded record is resaved with its other fields intact.
    /// </summary>
    bool DelLibCompLib::ILibraryContentDeleter.IsBinaryDeleted(int recordId) {
      RecordResultData fileRecord = null;

      // Read cached value.
      try {
        fileRecord = GetRecordDataFromCache(recordId);
      } catch { }

      if (UseCacheDataOnly) {
        return fileRecord != null ? fileRecord.BinaryDeleted : false;
      } else if (UseCacheWhenPossible && fileRecord != null && fileRecord.BinaryDeleted) {
        return fileRecord.BinaryDeleted;
      }

      // Get remote value.
      bool remoteData = this.GetService<DelLibCompLib::ILibraryContentDeleter>()
        .IsBinaryDeleted(recordId);

      // Store local as a cache.
      try {
        if (remoteData) {
          if (fileRecord == null) {
            fileRecord = new RecordResultData() {
              Id = recordId,
              BinaryDeleted = remoteData,
            };

            SaveRecordDataToCache(fileRecord);
          } else {
            if (fileRecord.BinaryDeleted != remoteData) {
              fileRecord.BinaryDeleted = remoteData;

              SaveRecordDataToCache(fileRecord);
            }
          }
        }
      } catch { }

      return remoteData;
    }

    DelLibCompLib::LibraryContentDeletionRecordResult DelLibCompLib::ILibraryContentDeleter.GetDeletionResult(int recordId) {
      RecordResultData fileRecord = null;

      // Read cached value.
      try {
        fileRecord = GetRecordDataFromCache(recordId);
      } catch { }

      // Unless cache-only mode is on, this query always asks the service.
      if (UseCacheDataOnly) {
        return fileRecord != null ? fileRecord.Result : null;
      }

      // Get remote value.
      DelLibCompLib::LibraryContentDeletionRecordResult remoteData = this.GetService<DelLibCompLib::ILibraryContentDeleter>()
        .GetDeletionResult(recordId);

      // Store local as a cache.
      try {
        if (fileRecord == null) {
          fileRecord = new RecordResultData() {
            Id = recordId,
          };
        }

        // Overwritten and saved on every call, including when the service returns null.
        fileRecord.Result = remoteData;
        SaveRecordDataToCache(fileRecord);
      } catch { }

      return remoteData;
    }

    void DelLibCompLib::ILibraryContentDeleter.ResetFailedStatus() {
      this.GetService<DelLibCompLib::ILibraryContentDeleter>().ResetFailedStatus();
    }

    #endregion

    #region Properties

    /// <summary>
    /// Gets or sets whether to get data from cache only.
    /// </summary>
    public bool UseCacheDataOnly {
      get { return this.useCacheDataOnly; }
      set {
        if (this.useCacheDataOnly != value) {
          this.useCacheDataOnly = value;
        }
      }
    }

    /// <summary>
    /// Gets or sets whether to get data from cache when possible.
    /// </summary>
    public bool UseCacheWhenPossible {
      get { return this.useCacheWhenPossible; }
      set {
        if (this.useCacheWhenPossible != value) {
          this.useCacheWhenPossible = value;
        }
      }
    }

    #endregion

    #region Methods

    /// <summary>
    /// Clears cache data.
    /// </summary>
    public void ClearCacheData() {
      string dirPath = this.cacheDirPath;
      // Matches word characters, an underscore, digits and the extension anywhere in the name,
      // e.g. record_12.dat.
      Regex regex = new Regex(String.Format(@"[\w]+_[\d]+{0}", CACHE_FILE_EXTENSION));

      // Only per-file delete errors are ignored; an error listing the directory reaches the
      // caller.
      foreach (string filePath in Directory.GetFiles(dirPath)) {
        string fileName = Path.GetFileName(filePath);
        if (regex.IsMatch(fileName)) {
          try {
            File.Delete(filePath);
          } catch { }
        }
      }
    }

    #endregion

    #region Private

    string GetCacheDirPath() {
      // Path.GetTempPath is the current user's temp folder, so each user gets a separate cache.
      string result = Path.Combine(Path.GetTempPath(), CACHE_DIR_NAME);

      if (!Directory.Exists(result)) {
        Directory.CreateDirectory(result);
      }

      return result;
    }

    string GetRecordCacheFilePath(int recordId) {
      // Id 42 gives record_42.dat; id -42 gives record_-42.dat, which the ClearCacheData pattern
      // does not match because a minus sign follows the underscore.
      string fileName = String.Format("record_{0}{1}", recordId, CACHE_FILE_EXTENSION);

      return Path.Combine(this.cacheDirPath, fileName);
    }

    RecordResultData GetRecordDataFromCache(int recordId) {
      string filePath = GetRecordCacheFilePath(recordId);

      // A missing file means nothing is cached, and null is returned; load errors propagate to the
      // callers, whose empty catch treats them as a cache miss.
      return File.Exists(filePath) ?
        DataManager.Load<RecordResultData>(filePath) : null;
    }

    void SaveRecordDataToCache(RecordResultData record) {
      // The record's Id alone picks the file, so a later save for the same id replaces the earlier
      // file.
      int recordId = record.Id;
      string filePath = GetRecordCacheFilePath(recordId);

      DataManager.Save<RecordResultData>(record, filePath);
    }

    #endregion
  }
}
