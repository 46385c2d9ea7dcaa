using System;
using System.Collections.Generic;
using System.Linq;

using ElvaRia.Data.Local;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    /// <summary>
    /// Provides static factory methods to handle library information provider.
    /// </summary>
    public static class LibraryInfoMangerFactory
    {
        /// <summary>
        /// Creates a library information manager that reads the library data from the COSA host at
        /// hostUri.
        /// </summary>
        public static ILibraryInfoManager CreateRemoteLibraryInfoManager(IServiceProvider parentProvider, Uri hostUri)
        {
            return new RemoteLibraryInfoManager(parentProvider, hostUri);
        }
    }

    /// <summary>
    /// The library chapters of the COSA host, kept by chapter id; they are reloaded by
    /// InitializeData and when the data change monitor reports a new data stamp.
    /// </summary>
    internal class RemoteLibraryInfoManager : RemoteHostClient, ILibraryInfoManager
    {
        private int dataAccessToken;
        private bool dataInitialized;
        private bool monitorRegistered;

        private Guid lastDataStamp;
        private DateTime lastStampTime;
        private Dictionary<int, LibraryVideoChapterInfo> chapterList;
        private List<int> recordIdList;

        public RemoteLibraryInfoManager(IServiceProvider parentProvider, Uri hostUri)
            : base(parentProvider, hostUri)
        {
            this.lastDataStamp = Guid.Empty;
            this.lastStampTime = DateTime.MinValue;
        }

        /// <summary>
        /// Chapters by id; the record ids in the order their first chapter comes.
        /// </summary>
        internal static Dictionary<int, LibraryVideoChapterInfo> ReadChapters(IEnumerable<LibraryVideoChapterInfo> chapters, List<int> recordIds)
        {
            var chapterList = new Dictionary<int, LibraryVideoChapterInfo>();
            foreach (var chapter in chapters ?? Enumerable.Empty<LibraryVideoChapterInfo>())
            {
                chapterList[chapter.Id] = chapter;
                if (chapter.Record != null && !recordIds.Contains(chapter.Record.Id))
                    recordIds.Add(chapter.Record.Id);
            }
            return chapterList;
        }

        private void InitializeLibraryData()
        {
            try
            {
                using (var proxy = new AcceleratorServiceClientProxy(this, hostUri))
                {
                    Guid dataStamp = proxy.GetDataStamp();
                    var recordIds = new List<int>();
                    this.chapterList = ReadChapters(proxy.GetChapters(), recordIds);
                    this.recordIdList = recordIds;
                    this.lastDataStamp = dataStamp;
                }
            }
            catch (System.Net.Sockets.SocketException ex)
            {
                throw ClientBindings.HostNotFound(hostUri, ex);
            }
            dataInitialized = true;
        }

        private T ReadData<T>(Func<T> read)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
                if (!dataInitialized)
                    InitializeLibraryData();
                return read();
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        #region ILibraryInfoManager Members

        void ILibraryInfoManager.InitializeData()
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
                InitializeLibraryData();

                if (!monitorRegistered)
                {
                    var monitor = this.GetService<IDataChangeMonitor>();
                    if (monitor != null)
                        monitor.DataChanged += new EventHandler<DataChangedEventArgs>(dataChangeMonitor_DataChanged);
                    monitorRegistered = true;
                }
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        IEnumerable<int> ILibraryInfoManager.GetRecordIds()
        {
            return ReadData(() => this.recordIdList);
        }

        IDictionary<int, LibraryVideoChapterInfo> ILibraryInfoManager.GetChapters()
        {
            return ReadData(() => this.chapterList);
        }

        /// <summary>
        /// Guid.Empty for an unknown chapter or one without checksum.
        /// </summary>
        Guid ILibraryInfoManager.GetChapterChecksum(int chapterId)
        {
            return ReadData(() =>
            {
                LibraryVideoChapterInfo chapter;
                if (chapterList.TryGetValue(chapterId, out chapter) && chapter.Checksum.HasValue)
                    return chapter.Checksum.Value;
                return Guid.Empty;
            });
        }

        /// <summary>
        /// -1 for an unknown chapter or one without record.
        /// </summary>
        int ILibraryInfoManager.GetRecordId(int chapterId)
        {
            return ReadData(() =>
            {
                LibraryVideoChapterInfo chapter;
                if (chapterList.TryGetValue(chapterId, out chapter) && chapter.Record != null)
                    return chapter.Record.Id;
                return -1;
            });
        }

        Guid ILibraryInfoManager.GetDataStamp()
        {
            return ReadData(() => this.lastDataStamp);
        }

        #endregion

        /// <summary>
        /// Reloads for a newer notice with another data stamp; a failed reload is logged.
        /// </summary>
        private void dataChangeMonitor_DataChanged(object sender, DataChangedEventArgs e)
        {
            if (!ThreadSafeAccessor.AcquireAccess(ref dataAccessToken))
                return;
            try
            {
                if (this.lastStampTime > e.StampTime || (dataInitialized && this.lastDataStamp == e.DataStamp))
                    return;
                InitializeLibraryData();
                this.lastStampTime = e.StampTime;
            }
            catch (Exception ex)
            {
                var logWriter = this.GetService<ILogWriter>();
                if (logWriter != null)
                    logWriter.WriteError(ex, null, "{5E0B4C7A-2D61-4F3B-9A8E-7C1D2B3F4A51}");
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        protected override void DisposeClient(bool disposing)
        {
            try
            {
                var monitor = this.GetService<IDataChangeMonitor>();
                if (monitorRegistered && monitor != null)
                    monitor.DataChanged -= new EventHandler<DataChangedEventArgs>(dataChangeMonitor_DataChanged);
            }
            catch { }
        }
    }
}
