/*
 * Declares the contracts for an upload acceleration pipeline: finding repository files, uploading
 * and converting them, caching data, reading library chapter and record info, logging, progress
 * reporting, sample data, settings checks and sync reports. Data blobs are identified by a Guid
 * checksum across the cache and search contracts, and records by an int id across the library and
 * report contracts. Only the signatures are declared here, with no implementations.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components.Controller.Database;
namespace ElvaRia.Upload.Accelerate
{
    /// <summary>
    /// Entries are looked up by checksum plus a DataLocations value, but CleanCacheData takes only
    /// the checksum.
    /// </summary>
    public interface ICacheDataManager
    {
        Stream GetCacheData(Guid checksum, DataLocations location);
        /// <summary>
        /// The byte count is passed beside the stream rather than read from it.
        /// </summary>
        void SaveCacheData(Stream source, long size, Guid checksum, DataLocations location);
        void CleanCacheData(Guid checksum);
        bool IsCacheExisted(Guid checksum, DataLocations location);
    }

    /// <summary>
    /// Interface for codec information manager.
    /// </summary>
    public interface ICodecInfoManager
    {
        /// <summary>
        /// Gets or sets a value indicating whether to enable hardware acceleration.
        /// </summary>
        bool HardwareAccelerationEnabled { get; set; }
    }

    public interface IFileConverter
    {
        void ConvertFile(FileConversionPara para);
    }

    public interface IFileSearcher
    {
        IEnumerable<RepositoryFileInfo> GetFiles(FileSearchPara para);

        /// <summary>
        /// Takes the same Guid checksum key that the cache manager uses.
        /// </summary>
        Stream GetDataStream(Guid checksum);
    }

    public interface IFileUploader
    {
        void UploadFile(FileUploadPara para);
    }

    public interface ILibraryInfoManager
    {
        void InitializeData();
        /// <summary>
        /// Gets the record id.
        /// </summary>
        /// <param name="chapterId">The chapter id.</param>
        /// <returns>The record.</returns>
        int GetRecordId(int chapterId);
        
        Guid GetChapterChecksum(int chapterId);
        /// <summary>
        /// Maps each int chapter id to its LibraryVideoChapterInfo.
        /// </summary>
        IDictionary<int,LibraryVideoChapterInfo> GetChapters();
        IEnumerable<int> GetRecordIds();
        Guid GetDataStamp ();
    }

    public interface ILogWriter
    {
        /// <summary>
        /// Takes a format string followed by a variable number of arguments.
        /// </summary>
        void WriteLine(string format,params object[] args);
        void WriteError(Exception ex, string message,string traceCode);
    }

    public interface IProgressCalculator
    {
        bool RaiseEvent { get; set; }

        event EventHandler<ProgressEventArgs> ProcessProgressed;
    }

    public interface ISampleDataManager
    {
        Stream GetAviDataSample();
        Stream GetWmvDataSample();
    }

    public interface ISimpleSettingManager
    {
        bool IsSimpleSettingEnabled();
        bool IsVideoUploadEnabled();
    }

    public interface ISyncReportManager
    {
        void SaveReport(SyncReport report);
        /// <summary>
        /// Reports are fetched per int record id, the same kind of id that ILibraryInfoManager
        /// returns.
        /// </summary>
        List<SyncReport> GetReports(int recordId);

        List<int> GetCompletedRecords();

        int GetNumberOfCompletedRecords();
    }
}
