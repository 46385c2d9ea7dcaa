// Stand-in for the library server's download ("Push-To") service, 010's GeneralDownloadService: the
// General.IDownloadService contract of 052 on a net.tcp ServiceHost (no security) at
// net.tcp://127.0.0.1:PORT/DownloadService/General/. Every answer is computed from the calls and from
// DownloadServiceData: a queued record advances by ProgressStep per progress query and, when done, is
// put in the working folder and leaves the new-record list at the next progress query; cancel stops an unfinished download (DownloadCancelled);
// exclude, delete and acknowledge take a record off the list and queue a notification for
// UpdateTransactionQueue.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Threading;
using ElvaRia.Library.DownloadService;
using ElvaRia.Library.DownloadService.Client.General;

namespace ElvaRia.Stubs.LibraryDownloadService
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class DownloadServiceStandIn : IDownloadService, IDisposable
    {
        public const string ServicePath = "DownloadService/General/";

        private readonly object _lock = new object();
        private readonly Dictionary<string, ProcessProgress> _downloads = new Dictionary<string, ProcessProgress>();
        private readonly List<string> _notifications = new List<string>();
        private readonly List<string> _calls = new List<string>();
        private ServiceHost _host;
        private Timer _knock;

        public DownloadServiceData Data { get; private set; }

        public int Port { get; private set; }

        public Uri ServiceUri { get { return new Uri("net.tcp://127.0.0.1:" + Port + "/" + ServicePath); } }

        public DownloadServiceStandIn(DownloadServiceData data, int port)
        {
            Data = data;
            Port = port;
            Start();
        }

        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        /// <summary>Opens the host; the service keeps its state across Stop and Start.</summary>
        public void Start()
        {
            _host = new ServiceHost(this);
            _host.AddServiceEndpoint(typeof(IDownloadService), new NetTcpBinding(SecurityMode.None), ServiceUri);
            _host.Open();
            // Mono's net.tcp listener can miss the wake-up for a connection that arrives while it re-arms its
            // accept; that client then waits for its preamble answer until the next connection comes in. So
            // under Mono the stand-in knocks on its own port twice a second.
            if (Type.GetType("Mono.Runtime") != null)
                _knock = new Timer(_ => Knock(), null, 500, 500);
        }

        private void Knock()
        {
            try
            {
                using (var client = new TcpClient())
                    client.Connect(IPAddress.Loopback, Port);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>Closes the host: connections are refused until Start.</summary>
        public void Stop()
        {
            if (_knock != null)
                _knock.Dispose();
            _knock = null;
            if (_host == null)
                return;
            try { _host.Close(TimeSpan.FromSeconds(5)); }
            catch (Exception) { _host.Abort(); }
            _host = null;
        }

        public void Dispose()
        {
            Stop();
        }

        /// <summary>The calls received so far, oldest first, as "Operation ProductType_RemoteId".</summary>
        public List<string> Calls
        {
            get { lock (_lock) return _calls.ToList(); }
        }

        /// <summary>The notifications queued for the online service and not yet sent by UpdateTransactionQueue.</summary>
        public List<string> Notifications
        {
            get { lock (_lock) return _notifications.ToList(); }
        }

        private static string Key(RecordContent record)
        {
            return record == null ? "" : record.ProductType + "_" + record.RemoteId;
        }

        private void Log(string operation, RecordContent record)
        {
            lock (_lock) _calls.Add(operation + " " + Key(record));
        }

        private RecordContent Find(RecordContent record)
        {
            return Data.Records.FirstOrDefault(r => Key(r) == Key(record));
        }

        private bool Remove(RecordContent record, string notification)
        {
            RecordContent found = Find(record);
            if (found == null)
                return false;
            Data.Records.Remove(found);
            _downloads.Remove(Key(found));
            _notifications.Add(notification + " " + Key(found) + (string.IsNullOrEmpty(record.Status) ? "" : " " + record.Status));
            return true;
        }

        public RecordContent GetRecordDetails(RecordContent record)
        {
            Log("GetRecordDetails", record);
            lock (_lock) return Find(record);
        }

        public RecordContent[] GetNewRecords()
        {
            Log("GetNewRecords", null);
            lock (_lock)
            {
                foreach (RecordContent r in Data.Records)
                {
                    ProcessProgress progress;
                    r.IsDownloading = _downloads.TryGetValue(Key(r), out progress) && (progress.Status & (ProcessStatus.Completed | ProcessStatus.Cancelled)) == 0;
                }
                return Data.Records.ToArray();
            }
        }

        public void DownloadRecord(RecordContent record)
        {
            Log("DownloadRecord", record);
            lock (_lock)
            {
                if (Find(record) == null)
                    throw new FaultException("No such record " + Key(record));
                _downloads[Key(record)] = new ProcessProgress { Status = ProcessStatus.Pending | ProcessStatus.IsQueued, Message = "Queued for download." };
            }
        }

        public bool CancelRecordDownload(RecordContent record)
        {
            Log("CancelRecordDownload", record);
            lock (_lock)
            {
                ProcessProgress progress;
                if (!_downloads.TryGetValue(Key(record), out progress) || (progress.Status & (ProcessStatus.Completed | ProcessStatus.Cancelled)) > 0)
                    return false;
                progress.Status = ProcessStatus.DownloadCancelled;
                progress.Message = "Download cancelled.";
                return true;
            }
        }

        public void ExcludeRecord(RecordContent record)
        {
            Log("ExcludeRecord", record);
            lock (_lock) Remove(record, "Exclude");
        }

        /// <summary>Null for a record that is not being downloaded.</summary>
        public ProcessProgress GetRecordProgress(RecordContent record)
        {
            Log("GetRecordProgress", record);
            lock (_lock)
            {
                ProcessProgress progress;
                if (!_downloads.TryGetValue(Key(record), out progress))
                    return null;
                if ((progress.Status & ProcessStatus.Cancelled) > 0)
                    return progress;
                if ((progress.Status & ProcessStatus.Completed) > 0)
                {
                    // A finished record leaves the new-record list once its completion has been read.
                    RecordContent done = Find(record);
                    if (done != null)
                        Data.Records.Remove(done);
                    return progress;
                }
                progress.Progress = Math.Min(100, progress.Progress + Data.ProgressStep);
                if (progress.Progress < 100)
                {
                    progress.Status = ProcessStatus.Running | ProcessStatus.Downloading;
                    progress.Message = string.Format("Downloading... {0}%", progress.Progress);
                    return progress;
                }
                progress.Status = ProcessStatus.WorkComplete;
                progress.Message = "Download completed.";
                RecordStatus status;
                if (!Data.Statuses.TryGetValue(Key(record), out status))
                    Data.Statuses[Key(record)] = status = new RecordStatus();
                status.Location |= RecordLocation.WorkingFolder;
                status.WorkingFolderName = Data.WorkingFolderName;
                return progress;
            }
        }

        public Stream GetRemoteResource(Uri resourceUri)
        {
            lock (_lock) _calls.Add("GetRemoteResource " + resourceUri);
            string path = Data.ResourcesDirectory == null ? null : Path.Combine(Data.ResourcesDirectory, Path.GetFileName(resourceUri.AbsolutePath));
            if (path == null || !File.Exists(path))
                throw new FaultException("No such resource " + resourceUri);
            return new MemoryStream(File.ReadAllBytes(path));
        }

        public void TriggerLibraryLicensedRecordUpdate()
        {
            Log("TriggerLibraryLicensedRecordUpdate", null);
        }

        public void TriggerLibraryUnlicensedRecordUpdate()
        {
            Log("TriggerLibraryUnlicensedRecordUpdate", null);
        }

        public void UpdateRecord(string assetId, ProductTypes productType)
        {
            lock (_lock)
            {
                _calls.Add("UpdateRecord " + (int)productType + "_" + assetId);
                _notifications.Add("Update " + (int)productType + "_" + assetId);
            }
        }

        /// <summary>Sends the queued notifications: true when there were any.</summary>
        public bool UpdateTransactionQueue()
        {
            Log("UpdateTransactionQueue", null);
            lock (_lock)
            {
                bool any = _notifications.Count > 0;
                _notifications.Clear();
                return any;
            }
        }

        /// <summary>False for a record without transactions (as the host) or one the service does not offer.</summary>
        public bool DeleteRecord(RecordContent record)
        {
            Log("DeleteRecord", record);
            if (record == null || record.Transactions == null)
                return false;
            lock (_lock) return Remove(record, "Delete");
        }

        public RecordStatus GetRecordStatus(RecordContent record)
        {
            Log("GetRecordStatus", record);
            lock (_lock)
            {
                RecordStatus status;
                return Data.Statuses.TryGetValue(Key(record), out status) ? status : new RecordStatus { Location = RecordLocation.None };
            }
        }

        /// <summary>The user keeps the copy already on the server: the record leaves the list and an Import notification is queued.</summary>
        public void AcknowledgeRecordDownloadStatus(RecordContent record)
        {
            Log("AcknowledgeRecordDownloadStatus", record);
            lock (_lock) Remove(record, "Import");
        }
    }
}
