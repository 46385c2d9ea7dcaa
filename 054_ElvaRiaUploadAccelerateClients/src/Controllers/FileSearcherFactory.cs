using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.ServiceModel;
using System.Threading;

using ElvaRia.Upload.Accelerate.Clients.Extensions;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    public static class FileSearcherFactory
    {
        /// <summary>
        /// Searches the files to sync through the accelerator service of the COSA host.
        /// </summary>
        public static IFileSearcher CreateRemoteFileSearcher(IServiceProvider parentProvider, Uri hostUri)
        {
            return new RemoteFileSearcher(parentProvider, hostUri);
        }

        /// <summary>
        /// Takes the files to sync from the sync file distribution service of the COSA host, which
        /// hands each file to one client only.
        /// </summary>
        public static IFileSearcher CreateRemoteSyncFileSearcher(IServiceProvider parentProvider, Uri hostUri)
        {
            return new RemoteSyncFileSearcher(parentProvider, hostUri);
        }
    }

    /// <summary>
    /// The files the host's accelerator service hands out, until the host has analyzed its
    /// repository and has no file left; while it is still analyzing, it is asked again every
    /// PollIntervalMillisecond.
    /// </summary>
    internal class RemoteFileSearcher : RemoteHostClient, IFileSearcher
    {
        public int PollIntervalMillisecond { get; set; }

        public RemoteFileSearcher(IServiceProvider parentProvider, Uri hostUri)
            : base(parentProvider, hostUri)
        {
            this.PollIntervalMillisecond = 3000;
        }

        /// <summary>
        /// A new connection for each question, so the time this client spends on a file does not
        /// let an open connection to the host time out.
        /// </summary>
        IEnumerable<RepositoryFileInfo> IFileSearcher.GetFiles(FileSearchPara para)
        {
            FileSearchProgress progressInfo = para == null ? null : para.ProgressInfo;
            RemoteSearchProgress.Start(progressInfo);
            while (true)
            {
                LibraryOnlineFileInfo fileInfo;
                RemoteFileSearchProgress remoteProgress;
                bool analyzed;
                try
                {
                    using (var proxy = new AcceleratorServiceClientProxy(this, hostUri))
                    {
                        analyzed = proxy.IsRepositoryAnalyzed();
                        fileInfo = proxy.GetNextSyncFile();
                        remoteProgress = proxy.GetFileSearchProgress();
                    }
                }
                catch (SocketException ex)
                {
                    throw ClientBindings.HostNotFound(hostUri, ex);
                }
                if (fileInfo == null)
                {
                    if (analyzed)
                        break;
                    RemoteSearchProgress.Update(progressInfo, remoteProgress, null);
                    Thread.Sleep(PollIntervalMillisecond);
                    continue;
                }

                Guid checksum = fileInfo.Checksum;
                RepositoryFileInfo file = fileInfo.ConvertToRepositoryFileInfo(() => ((IFileSearcher)this).GetDataStream(checksum));
                RemoteSearchProgress.Update(progressInfo, remoteProgress, file);
                yield return file;
            }
            RemoteSearchProgress.Complete(progressInfo);
        }

        /// <summary>
        /// Null when the host has no data for the checksum.
        /// </summary>
        Stream IFileSearcher.GetDataStream(Guid checksum)
        {
            return ReadThrough(new AcceleratorServiceClientProxy(this, hostUri), proxy => proxy.GetDataStream(checksum), true);
        }
    }

    /// <summary>
    /// The files the host's sync file distribution service hands to this client until it has none
    /// left; their data comes from the host's library file data service.
    /// </summary>
    internal class RemoteSyncFileSearcher : RemoteHostClient, IFileSearcher
    {
        public RemoteSyncFileSearcher(IServiceProvider parentProvider, Uri hostUri)
            : base(parentProvider, hostUri)
        {
        }

        IEnumerable<RepositoryFileInfo> IFileSearcher.GetFiles(FileSearchPara para)
        {
            FileSearchProgress progressInfo = para == null ? null : para.ProgressInfo;
            RemoteSearchProgress.Start(progressInfo);
            using (var session = new SyncSession(this, hostUri))
            {
                LibraryOnlineFileInfo fileInfo;
                while ((fileInfo = session.GetNextFile()) != null)
                {
                    Guid checksum = fileInfo.Checksum;
                    RepositoryFileInfo file = fileInfo.ConvertToRepositoryFileInfo(() => ((IFileSearcher)this).GetDataStream(checksum));
                    RemoteSearchProgress.Update(progressInfo, session.GetFileSearchProgress(), file);
                    yield return file;
                }
            }
            RemoteSearchProgress.Complete(progressInfo);
        }

        /// <summary>
        /// This client's registration with the distribution service, over a duplex connection. A
        /// connection that was lost while this client worked on a file (a fault is no loss) is
        /// opened again once, with the client registered anew; unregistered at the end.
        /// </summary>
        private class SyncSession : IDisposable
        {
            private IServiceProvider provider;
            private Uri hostUri;
            private SyncFileDistributionCallbackClient callbackClient;
            private SyncFileDistributionClientProxy proxy;
            private Guid clientId;

            public SyncSession(IServiceProvider provider, Uri hostUri)
            {
                this.provider = provider;
                this.hostUri = hostUri;
                this.callbackClient = new SyncFileDistributionCallbackClient(provider);
                Open();
            }

            private void Open()
            {
                if (proxy != null)
                    proxy.Dispose();
                var callbackInstance = new InstanceContext(callbackClient);
                callbackClient.SetCallbackInstance(callbackInstance);
                proxy = new SyncFileDistributionClientProxy(provider, callbackInstance, hostUri);
                try
                {
                    proxy.Connect();
                }
                catch (SocketException ex)
                {
                    throw ClientBindings.HostNotFound(hostUri, ex);
                }
                clientId = proxy.RegisterClient(clientId);
                if (clientId == Guid.Empty)
                    throw new CommunicationException("The COSA host refused to register this client for sync files.");
            }

            public LibraryOnlineFileInfo GetNextFile()
            {
                try
                {
                    return proxy.GetNextFile(clientId);
                }
                catch (CommunicationException ex) when (!(ex is FaultException))
                {
                    Open();
                    return proxy.GetNextFile(clientId);
                }
            }

            public RemoteFileSearchProgress GetFileSearchProgress()
            {
                return proxy.GetFileSearchProgress(clientId);
            }

            public void Dispose()
            {
                try { proxy.UnregisterClient(clientId); }
                catch { }
                proxy.Dispose();
                callbackClient.Dispose();
            }
        }

        /// <summary>
        /// The library file of the checksum; a host without it answers with a fault.
        /// </summary>
        Stream IFileSearcher.GetDataStream(Guid checksum)
        {
            return ReadThrough(new LibraryFileDataServiceClientProxy(this, hostUri), proxy => proxy.GetLibraryData(checksum));
        }
    }

    /// <summary>
    /// Keeps the caller's search progress in step with the host's.
    /// </summary>
    internal static class RemoteSearchProgress
    {
        public static void Start(FileSearchProgress progressInfo)
        {
            if (progressInfo == null)
                return;
            progressInfo.SearchState = FileSearchStates.Started;
            progressInfo.Activity = null;
            progressInfo.LastResult = null;
        }

        public static void Update(FileSearchProgress progressInfo, RemoteFileSearchProgress remoteProgress, RepositoryFileInfo lastResult)
        {
            if (progressInfo == null)
                return;
            if (remoteProgress != null)
                progressInfo.Activity = remoteProgress.Activity;
            if (lastResult != null)
                progressInfo.LastResult = lastResult;
        }

        public static void Complete(FileSearchProgress progressInfo)
        {
            if (progressInfo != null)
                progressInfo.SearchState = FileSearchStates.Completed;
        }
    }
}
