using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using ElvaRia.Upload.Accelerate.Clients.Controllers;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Tests.UploadAccelerateClients
{
    /// <summary>
    /// A test double of the COSA host on 027's service contracts (the real services stay behind 027's
    /// activation check), with the paths and bindings 054's clients use. It answers from the
    /// chapters, files, cache entries and reports the test gives it and those its clients send.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class CosaHostDouble : IAcceleratorService, IAcceleratorSyncReportService, IFileDataService, IFileDistributionService, INotificationService, IDisposable
    {
        private readonly ServiceHost host;
        private readonly Dictionary<Guid, INotificationServiceCallback> listeners = new Dictionary<Guid, INotificationServiceCallback>();
        private readonly HashSet<Guid> syncClients = new HashSet<Guid>();

        public Uri HostUri { get; }
        public List<LibraryVideoChapterInfo> Chapters { get; } = new List<LibraryVideoChapterInfo>();
        public Guid DataStamp { get; set; }
        public Queue<LibraryOnlineFileInfo> Files { get; } = new Queue<LibraryOnlineFileInfo>();
        public Dictionary<Guid, byte[]> FileData { get; } = new Dictionary<Guid, byte[]>();
        public bool Analyzed { get; set; }
        public Dictionary<string, byte[]> Cache { get; } = new Dictionary<string, byte[]>();
        public List<SyncReport> Reports { get; } = new List<SyncReport>();
        public string SavedHeaders { get; private set; }
        public int Registrations { get; private set; }

        public enum Services { Accelerator, FileData, Notification }

        /// <summary>
        /// Under Mono, endpoints share a port only with one binding object, and a callback's answer is lost
        /// when the duplex endpoint shares it: the streamed library file data service and the data
        /// notification service each get a host (and port) of their own; Accelerator hosts the others.
        /// </summary>
        public CosaHostDouble(int port, Services services = Services.Accelerator)
        {
            HostUri = new Uri("net.tcp://127.0.0.1:" + port + "/");
            host = new ServiceHost(this, HostUri);
            if (services == Services.FileData)
            {
                host.AddServiceEndpoint(typeof(IFileDataService), ClientBindings.Create("LibraryFileDataService"), "LibraryFileDataService/");
            }
            else if (services == Services.Notification)
            {
                host.AddServiceEndpoint(typeof(INotificationService), ClientBindings.Create("LibrarySyncDataNotificationService"), "LibrarySyncDataNotificationService/");
            }
            else
            {
                var binding = ClientBindings.Create("IAcceleratorService");
                host.AddServiceEndpoint(typeof(IAcceleratorService), binding, "AcceleratorService/");
                host.AddServiceEndpoint(typeof(IAcceleratorSyncReportService), binding, "AcceleratorSyncReportService/");
                host.AddServiceEndpoint(typeof(IFileDistributionService), binding, "LibrarySyncFileDistributionService/");
            }
            host.Open();
        }

        public void Dispose()
        {
            host.Abort();
        }

        /// <summary>
        /// Tells every registered listener that the library data changed. The notice is sent from another
        /// thread and its answer is not awaited: under Mono the answer to a callback does not come back.
        /// </summary>
        public void Notify(Guid dataStamp, DateTime time)
        {
            List<KeyValuePair<Guid, INotificationServiceCallback>> current;
            lock (listeners) current = listeners.ToList();
            foreach (var listener in current)
            {
                ((IContextChannel)listener.Value).OperationTimeout = TimeSpan.FromSeconds(5);
                var notice = new NotificationInfo { ClientID = listener.Key, DataStamp = dataStamp, Time = time };
                System.Threading.ThreadPool.QueueUserWorkItem(_ => { try { listener.Value.NotifyClient(notice); } catch (Exception) { } });
            }
        }

        private static string CacheKey(Guid checksum, string location) { return checksum + "_" + location; }

        private IEnumerable<SyncReport> ReportsOf(int recordId)
        {
            return Reports.Where(r => Chapters.Any(c => c.Id == r.ChapterId && c.Record.Id == recordId));
        }

        // IAcceleratorService: files are handed out once, in order; data by checksum.
        LibraryOnlineFileInfo IAcceleratorService.GetNextSyncFile() { lock (Files) return Files.Count > 0 ? Files.Dequeue() : null; }
        Stream IAcceleratorService.GetDataStream(Guid checksum) { return FileData.ContainsKey(checksum) ? new MemoryStream(FileData[checksum]) : null; }
        bool IAcceleratorService.IsRepositoryAnalyzed() { return Analyzed; }
        RemoteFileSearchProgress IAcceleratorService.GetFileSearchProgress() { return new RemoteFileSearchProgress { Activity = Files.Count + " file(s) left" }; }
        LibraryVideoChapterInfo[] IAcceleratorService.GetChapters() { return Chapters.ToArray(); }
        Guid IAcceleratorService.GetDataStamp() { return DataStamp; }

        // IAcceleratorSyncReportService: a record is completed when each of its chapters has an Archived report.
        void IAcceleratorSyncReportService.SaveReport(SyncReport report) { lock (Reports) Reports.Add(report); }
        List<SyncReport> IAcceleratorSyncReportService.GetReports(int recordId) { return ReportsOf(recordId).ToList(); }
        int IAcceleratorSyncReportService.GetNumberOfCompletedRecords() { return ((IAcceleratorSyncReportService)this).GetCompletedRecords().Count; }
        List<int> IAcceleratorSyncReportService.GetCompletedRecords()
        {
            return Chapters.GroupBy(c => c.Record.Id)
                .Where(g => g.All(c => Reports.Any(r => r.ChapterId == c.Id && r.ReportType == SyncReportTypes.Archived)))
                .Select(g => g.Key).ToList();
        }

        // IFileDataService: the cache is keyed by checksum and location name.
        LibraryDataMessageContract IFileDataService.GetLibraryDataInfo(Guid checksum) { return new LibraryDataMessageContract { Exists = FileData.ContainsKey(checksum) }; }
        Stream IFileDataService.GetLibraryData(Guid checksum)
        {
            if (!FileData.ContainsKey(checksum)) throw new FaultException<string>("Cannot find library data.", "Cannot find library data.");
            return new MemoryStream(FileData[checksum]);
        }
        LibraryDataMessageContract IFileDataService.GetLibraryCacheDataInfo(Guid checksum, FileResolutions resolution)
        {
            string key = CacheKey(checksum, ((DataLocations)(int)resolution).ToString());
            return new LibraryDataMessageContract { Exists = Cache.ContainsKey(key), Size = Cache.ContainsKey(key) ? Cache[key].Length : 0 };
        }
        Stream IFileDataService.GetLibraryCacheData(Guid checksum, FileResolutions resolution)
        {
            string key = CacheKey(checksum, ((DataLocations)(int)resolution).ToString());
            if (!Cache.ContainsKey(key)) throw new FaultException<string>("Cannot find library cache data.", "Cannot find library cache data.");
            return new MemoryStream(Cache[key]);
        }
        void IFileDataService.SaveLibraryCacheData(LibraryDataMessage message)
        {
            using (message)
            using (var data = new MemoryStream())
            {
                message.DataStream.CopyTo(data);
                lock (Cache) Cache[CacheKey(message.Checksum, message.Resolution)] = data.ToArray();
                SavedHeaders = message.Extension + " " + message.Length;
            }
        }
        void IFileDataService.CleanLibraryCacheData(Guid checksum)
        {
            lock (Cache) foreach (var key in Cache.Keys.Where(k => k.StartsWith(checksum.ToString())).ToList()) Cache.Remove(key);
        }

        // IFileDistributionService: registered clients take the files in turn.
        void IFileDistributionService.Connect() { }
        Guid IFileDistributionService.RegisterClient(Guid clientId)
        {
            var id = Guid.NewGuid();
            lock (syncClients) { syncClients.Remove(clientId); syncClients.Add(id); }
            return id;
        }
        void IFileDistributionService.UnregisterClient(Guid clientId) { lock (syncClients) syncClients.Remove(clientId); }
        LibraryOnlineFileInfo IFileDistributionService.GetNextFile(Guid clientId)
        {
            lock (syncClients) if (!syncClients.Contains(clientId)) throw new FaultException("client is not registered with service.");
            return ((IAcceleratorService)this).GetNextSyncFile();
        }
        RemoteFileSearchProgress IFileDistributionService.GetFileSearchProgress(Guid clientId) { return ((IAcceleratorService)this).GetFileSearchProgress(); }
        public int SyncClientCount { get { lock (syncClients) return syncClients.Count; } }

        // INotificationService
        Guid INotificationService.RegisterClient(Guid id)
        {
            var newId = Guid.NewGuid();
            lock (listeners)
            {
                listeners.Remove(id);
                listeners[newId] = OperationContext.Current.GetCallbackChannel<INotificationServiceCallback>();
                Registrations++;
            }
            return newId;
        }
        void INotificationService.UnregisterClient(Guid id) { lock (listeners) listeners.Remove(id); }
        public int ListenerCount { get { lock (listeners) return listeners.Count; } }
    }
}
