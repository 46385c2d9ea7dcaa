/*
 * Resolves three kinds of server paths (the binary data directory, the database file and the local
 * cache directory), either synchronously through Query or on the thread pool through BeginQuery,
 * which reports progress through the started, completed and aborted events. Each path type has a
 * QueryTrack whose counter goes up on every BeginQuery, so an earlier worker for the same type
 * finds itself out of date at its next checkpoint and ends without raising a completion or abort
 * event. A Retrieve command reads the registry or falls back to default hidden shares for a local
 * server, and asks CvNetEx for a remote one. A Validate command runs EnvironmentAnalyst permission
 * checks on a given path and turns their exceptions into statuses. runningCount counts workers in
 * flight for IsRunning.
 */
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRiaPackageUtil;
using Microsoft.Win32;
using System;
using System.ComponentModel.Design;
using System.Data.OleDb;
using System.IO;
using System.Net;
using System.Security;
using System.Threading;

namespace ElvaRia.Upload.Forms.ServerConnection.Controllers {
    class NetworkPathQuerier : IDisposable, IServiceProvider, INetworkPathQuerier, IOperationController {

        /// <summary>
        /// Holds the id of the newest asynchronous query issued for one path type. A worker
        /// compares its own id against lastQueryId to decide whether it has been superseded, and
        /// BeginQuery raises lastQueryId with Interlocked.Increment.
        /// </summary>
        private class QueryTrack {
            public NetworkPathTypes networkPathType;
            public long lastQueryId;
        }

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag turns repeated calls into no-ops. The disposing argument is not
        /// consulted, so the explicit call and the finalizer run the same body, and any exception
        /// from the container is swallowed.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if(!disposed) {
                try {
                    services.Dispose();
                } catch { }
                disposed = true;
            }
        }

        /// <summary>
        /// ServiceContainer answers from its own services and otherwise asks the parent provider
        /// given to the constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType) {
            if(services != null) {
                return services.GetService(serviceType);
            }
            return null;
        }

        /// <summary>
        /// Uses long.MaxValue as the id, so the check queryId &lt; lastQueryId is never true and
        /// this call can't be cancelled as stale. It runs on the caller's thread with no delay and
        /// raises no events. A Reset command throws OperationCanceledException and an Unknown
        /// command throws ArgumentException straight to the caller.
        /// </summary>
        NetworkPathQueryResult INetworkPathQuerier.Query(NetworkPathQueryParameter para) {
            long queryId = long.MaxValue;
            return GetNetworkPathQueryResult(queryId, para);
        }

        /// <summary>
        /// These explicit interface events are stored in private delegate fields so the OnProcess
        /// helpers can invoke them directly.
        /// </summary>
        event EventHandler<NetworkPathQueryEventArgs> INetworkPathQuerier.ProcessStarted {
            add {
                processStarted += value;
            }

            remove {
                processStarted -= value;
            }
        }

        event EventHandler<NetworkPathQueryEventArgs> INetworkPathQuerier.ProcessCompleted {
            add {
                processCompleted += value;
            }

            remove {
                processCompleted -= value;
            }
        }

        event EventHandler<NetworkPathQueryEventArgs> INetworkPathQuerier.ProcessAborted {
            add {
                processAborted += value;
            }

            remove {
                processAborted -= value;
            }
        }

        /// <summary>
        /// The track's id is raised before the work is queued, which immediately marks every
        /// earlier worker for this path type as stale. For example, two quick calls for
        /// DatabaseFilePath get ids 1 and 2. Worker 1 sees 1 &lt; 2 at its next check and stops
        /// silently, and only worker 2 can finish. para must carry a NetworkPathModel whose type
        /// has a track; otherwise the lookup throws on the caller's thread.
        /// </summary>
        void INetworkPathQuerier.BeginQuery(NetworkPathQueryParameter para) {
            var queryTrack = GetQueryTrack(para);
            var args = new NetworkPathQueryEventArgs {
                Parameter = para,
                QueryId = Interlocked.Increment(ref queryTrack.lastQueryId),
            };
            ThreadPool.QueueUserWorkItem(new WaitCallback(QueryNetworkPath), args);
        }

        /// <summary>
        /// True while any worker sits between its increment and its decrement. Workers decrement
        /// before raising Completed or Aborted, so a handler run by the last worker sees false.
        /// </summary>
        bool INetworkPathQuerier.IsRunning() {
            if(IsRunningCountZero()) {
                return false;
            } else {
                return true;
            }
        }

        /// <summary>
        /// The 1500 ms delay and the three tracks are fixed here. Every track starts at id 0, and
        /// NetworkPathTypes.Unknown gets no track, so looking it up throws KeyNotFoundException.
        /// </summary>
        public NetworkPathQuerier(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            this.queryDelay = 1500;
            this.queryTracks = new System.Collections.Generic.Dictionary<NetworkPathTypes, QueryTrack> {
                { NetworkPathTypes.BinaryDirPath, new QueryTrack { lastQueryId = 0, networkPathType = NetworkPathTypes.BinaryDirPath } },
                { NetworkPathTypes.DatabaseFilePath, new QueryTrack { lastQueryId = 0, networkPathType = NetworkPathTypes.DatabaseFilePath } },
                { NetworkPathTypes.LocalCacheDirPath, new QueryTrack { lastQueryId = 0, networkPathType = NetworkPathTypes.LocalCacheDirPath } },
            };
            this.runningCount = 0;
        }

        ~NetworkPathQuerier() {
            Dispose(false);
        }

        /// <summary>
        /// Called from the thread-pool worker, so subscribers run synchronously on that thread
        /// rather than on the thread that called BeginQuery.
        /// </summary>
        private void OnProcessStarted(NetworkPathQueryEventArgs e) {
            if(this.processStarted != null) {
                this.processStarted(this, e);
            }
        }

        private void OnProcessAborted(NetworkPathQueryEventArgs e) {
            if(this.processAborted != null) {
                this.processAborted(this, e);
            }
        }

        private void OnProcessCompleted(NetworkPathQueryEventArgs e) {
            if(this.processCompleted != null) {
                this.processCompleted(this, e);
            }
        }

        /// <summary>
        /// Interlocked is used because several thread-pool workers can change the count at once.
        /// </summary>
        private void IncreaseRunningCount() {
            Interlocked.Increment(ref this.runningCount);
        }

        private void DecreaseRunningCount() {
            Interlocked.Decrement(ref this.runningCount);
        }

        private bool IsRunningCountZero() {
            return this.runningCount == 0;
        }

        /// <summary>
        /// Throws KeyNotFoundException for a path type with no track, and NullReferenceException if
        /// para or its model is null.
        /// </summary>
        private QueryTrack GetQueryTrack(NetworkPathQueryParameter para) {
            var networkPathType = para.NetworkPathModel.NetworkPathType;
            return this.queryTracks[networkPathType];
        }



        /// <summary>
        /// An equal id means this query is still the newest one, so only a strictly newer
        /// BeginQuery cancels it.
        /// </summary>
        private void TryToThrowOperationCanceledException(long queryId, NetworkPathQueryParameter para) {
            var queryTrack = GetQueryTrack(para);
            if(queryId < queryTrack.lastQueryId) {
                throw new OperationCanceledException("Query is out of date.");
            }
        }

        /// <summary>
        /// The Reset path delivers an empty result with Unknown status through Completed, then
        /// throws to end the worker. That event fires before the worker's count is decremented, so
        /// a handler sees IsRunning as true.
        /// </summary>
        private void TryToRaiseCompleteEventAndThrowOperationCanceledExceptionIfReset(NetworkPathQueryEventArgs args) {
            if(args.Parameter.Command == NetworkPathQueryParameter.Commands.Reset) {
                args.Result = GetResetResult();
                this.OnProcessCompleted(args);
                throw new OperationCanceledException("Query is reset.");
            }
        }

        /// <summary>
        /// This throws OperationCanceledException rather than a general error, so the worker's
        /// handler for that exception ends the query without raising Aborted.
        /// </summary>
        private void ThrowOperationCanceledExceptionIfParameterInvalid(NetworkPathQueryParameter para) {
            if(para == null) {
                throw new OperationCanceledException("Parameter is missing.");
            }
        }


        /// <summary>
        /// Runs only on a Found result. Each EnvironmentAnalyst call reports a problem by throwing,
        /// so a call that returns normally upgrades the status to Available. The catch order
        /// matters: DirectoryNotFoundException and FileNotFoundException derive from IOException
        /// and would otherwise be reported as NotAccessible. An Unknown path type leaves the status
        /// at Found.
        /// </summary>
        private void AnalyzeResult(NetworkPathQueryParameter para, NetworkPathQueryResult result) {
            if(result.Status != NetworkPathQueryingStatus.Found) {
                return;
            }
            var networkPathType = para.NetworkPathModel.NetworkPathType;
            try {
                var path = result.Path;
                switch(networkPathType) {
                    case NetworkPathTypes.BinaryDirPath:
                        EnvironmentAnalyst.AnalzyeFolderPermissionsBinaryDirPath(path);
                        result.Status = NetworkPathQueryingStatus.Available;
                        break;
                    case NetworkPathTypes.DatabaseFilePath:
                        EnvironmentAnalyst.AnalzyeFolderPermissionsDatabaseFileDirPath(path);
                        result.Status = NetworkPathQueryingStatus.Available;
                        break;
                    case NetworkPathTypes.LocalCacheDirPath:
                        EnvironmentAnalyst.AnalzyeFolderPermissionsLocalCacheDirPath(path);
                        result.Status = NetworkPathQueryingStatus.Available;
                        break;
                    case NetworkPathTypes.Unknown:
                        break;
                    default:
                        break;
                }
            } catch(DirectoryNotFoundException e) {
                result.Status = NetworkPathQueryingStatus.NotFoundDirectory;
                result.Error = e;
            } catch(FileNotFoundException e) {
                result.Status = NetworkPathQueryingStatus.NotFoundFile;
                result.Error = e;
            } catch(IOException ioExecption) {
                result.Status = NetworkPathQueryingStatus.NotAccessible;
                result.Error = ioExecption;
            } catch(SecurityException securityException) {
                result.Status = NetworkPathQueryingStatus.NotAccessible;
                result.Error = securityException;
            } catch(OleDbException oleEx) {
                result.Status = NetworkPathQueryingStatus.NotAccessible;
                result.Error = oleEx;
            } catch(Exception e) {
                result.Status = NetworkPathQueryingStatus.ErrorOccurred;
                result.Error = e;
            }
        }

        /// <summary>
        /// The server name is resolved up front even when the registry gives the path. Any
        /// exception from the registry or CvNetEx becomes ErrorOccurred with the exception
        /// attached. An Unknown path type returns the result unchanged from construction.
        /// </summary>
        private NetworkPathQueryResult GetPathLocalServer(NetworkPathQueryParameter para) {
            var networkPathType = para.NetworkPathModel.NetworkPathType;
            var serverStatusModel = para.ServerStatusModel;
            var serverNameOrAddress = GetServerNameOrAddress(serverStatusModel);
            var result = new NetworkPathQueryResult();
            string path = null;
            try {
                switch(networkPathType) {
                    case NetworkPathTypes.BinaryDirPath:
                        path = GetRemoteBinaryDirPathInLocalServer();
                        // A registry setting takes precedence. If it is missing or empty, the
                        // default hidden share on the server is used and UseDefaultPath is set.
                        // For example, server "srv" gives \\srv\ElvaRiaData$\.
                        if(string.IsNullOrEmpty(path)) {
                            path = GetRemoteBinaryDirPathInLocalServer(serverNameOrAddress);
                            result.UseDefaultPath = true;
                        }
                        result.Path = path;
                        result.Status = NetworkPathQueryingStatus.Found;
                        break;
                    case NetworkPathTypes.DatabaseFilePath:
                        path = GetRemoteDatabaseFilePathInLocalServer();
                        // As with the binary directory, the registry value wins, and an empty one
                        // falls back to the default share built from the server name.
                        if(string.IsNullOrEmpty(path)) {
                            path = GetRemoteDatabaseFilePathInLocalServer(serverNameOrAddress);
                            result.UseDefaultPath = true;
                        }
                        result.Path = path;
                        result.Status = NetworkPathQueryingStatus.Found;
                        break;
                    case NetworkPathTypes.LocalCacheDirPath:
                        // The cache path is looked up only when CvNetEx reports a local cache on
                        // this machine. Otherwise path stays null and the status becomes Disabled
                        // instead of Found.
                        if(DoesLocalCacheExistInLocalServer()) {
                            path = GetRemoteLocalCacheDirPathInLocalServer();
                            if(string.IsNullOrEmpty(path)) {
                                path = GetRemoteLocalCacheDirPathInLocalServer(serverNameOrAddress);
                                result.UseDefaultPath = true;
                            }
                            result.Path = path;
                        }
                        result.Status = string.IsNullOrEmpty(path) ? NetworkPathQueryingStatus.Disabled : NetworkPathQueryingStatus.Found;
                        break;
                    case NetworkPathTypes.Unknown:
                        break;
                    default:
                        break;
                }
            } catch(Exception e) {
                result.Status = NetworkPathQueryingStatus.ErrorOccurred;
                result.Error = e;
            }
            return result;
        }

        /// <summary>
        /// Only ServerAddress is used here, not ServerName. With no address the result is
        /// ServerAddressNotFound and the server is not contacted. An empty reply from CvNetEx means
        /// NotAllowed for the binary and database paths but Disabled for the local cache. Each case
        /// creates and disposes its own CvNetEx.
        /// </summary>
        private NetworkPathQueryResult GetPathRemoteServer(NetworkPathQueryParameter para) {
            var npModel = para.NetworkPathModel;
            var serverStatusModel = para.ServerStatusModel;
            var networkPathType = npModel.NetworkPathType;
            var result = new NetworkPathQueryResult();
            var serverAddress = serverStatusModel.ServerAddress;
            if(string.IsNullOrEmpty(serverAddress)) {
                result.Status = NetworkPathQueryingStatus.ServerAddressNotFound;
                return result;
            }
            try {
                switch(networkPathType) {
                    case NetworkPathTypes.BinaryDirPath:
                        using(var cvnetEx = new CvNetEx()) {
                            result.Path = cvnetEx.GetRemoteLibraryServerDataPath(serverAddress);
                        }
                        if(string.IsNullOrEmpty(result.Path)) {
                            result.Status = NetworkPathQueryingStatus.NotAllowed;
                        } else {
                            result.Status = NetworkPathQueryingStatus.Found;
                        }
                        break;
                    case NetworkPathTypes.DatabaseFilePath:
                        using(var cvnetEx = new CvNetEx()) {
                            result.Path = cvnetEx.GetRemoteLibraryServerDatabasePath(serverAddress);
                        }
                        if(string.IsNullOrEmpty(result.Path)) {
                            result.Status = NetworkPathQueryingStatus.NotAllowed;
                        } else {
                            result.Status = NetworkPathQueryingStatus.Found;
                        }
                        break;
                    case NetworkPathTypes.LocalCacheDirPath:
                        using(var cvnetEx = new CvNetEx()) {
                            result.Path = cvnetEx.GetRemoteLibraryServerLocalCacheDataPath(serverAddress);
                        }
                        if(string.IsNullOrEmpty(result.Path)) {
                            result.Status = NetworkPathQueryingStatus.Disabled;
                        } else {
                            result.Status = NetworkPathQueryingStatus.Found;
                        }
                        break;
                    case NetworkPathTypes.Unknown:
                        break;
                    default:
                        break;

                }

            } catch(Exception e) {
                result.Status = NetworkPathQueryingStatus.ErrorOccurred;
                result.Error = e;
            }
            return result;
        }

        /// <summary>
        /// Unknown status with an empty path, which IsQuerySuccessful counts as a success.
        /// </summary>
        private NetworkPathQueryResult GetResetResult() {
            var result = new NetworkPathQueryResult {
                Path = string.Empty,
                Status = NetworkPathQueryingStatus.Unknown,
            };
            return result;
        }

        /// <summary>
        /// Staleness is checked before and after the work, so a result is discarded if a newer
        /// query arrived while it was being computed. Workers handle Reset before reaching this
        /// point, so only a synchronous Query lands in that branch. Validate treats para.Path as
        /// found and lets AnalyzeResult upgrade or downgrade it. Any other command returns null.
        /// </summary>
        private NetworkPathQueryResult GetNetworkPathQueryResult(long queryId, NetworkPathQueryParameter para) {
            var isLocalServer = para.NetworkPathModel.LocalServer;
            var path = para.Path;
            var npModel = para.NetworkPathModel;
            NetworkPathQueryResult npResult = null;

            TryToThrowOperationCanceledException(queryId, para);

            switch(para.Command) {
                case NetworkPathQueryParameter.Commands.Unknown:
                    throw new ArgumentException("No command is provided.");
                case NetworkPathQueryParameter.Commands.Reset:
                    throw new OperationCanceledException("operation is cancelled. but it should stop in a earlier stage.");
                case NetworkPathQueryParameter.Commands.Retrieve:
                    if(isLocalServer) {
                        npResult = GetPathLocalServer(para);
                    } else {
                        npResult = GetPathRemoteServer(para);
                    }
                    break;
                case NetworkPathQueryParameter.Commands.Validate:
                    npResult = new NetworkPathQueryResult {
                        Path = para.Path,
                        Status = NetworkPathQueryingStatus.Found,
                    };
                    AnalyzeResult(para, npResult);
                    break;
                default:
                    break;
            }
            // last chance to throw the OperationCanceledException
            TryToThrowOperationCanceledException(queryId, para);
            return npResult;
        }

        /// <summary>
        /// Unknown, Found, Available and Disabled count as success and lead to Completed. Every
        /// other status leads to Aborted, including those not listed, such as NotAllowed,
        /// NotAccessible, NotFoundDirectory and NotFoundFile.
        /// </summary>
        private bool IsQuerySuccessful(NetworkPathQueryResult result) {
            bool success = false;
            switch(result.Status) {
                case NetworkPathQueryingStatus.Unknown:
                    success = true;
                    break;
                case NetworkPathQueryingStatus.Found:
                    success = true;
                    break;
                case NetworkPathQueryingStatus.Available:
                    success = true;
                    break;
                case NetworkPathQueryingStatus.Disabled:
                    success = true;
                    break;
                case NetworkPathQueryingStatus.ServerAddressNotFound:
                    break;
                case NetworkPathQueryingStatus.Validating:
                    break;
                case NetworkPathQueryingStatus.ErrorOccurred:
                    break;
            }
            return success;
        }

        /// <summary>
        /// Worker body for BeginQuery. It increments the count, checks staleness, raises Started,
        /// handles Reset, sleeps queryDelay, computes the result, checks staleness again,
        /// decrements the count and raises Completed or Aborted. Every exit path decrements exactly
        /// once.
        /// </summary>
        private void QueryNetworkPath(object state) {
            this.IncreaseRunningCount();
            var sourceEventArgs = (NetworkPathQueryEventArgs)state;
            var para = sourceEventArgs.Parameter;
            var queryId = sourceEventArgs.QueryId;

            try {

                // Checked before Started, so a query superseded while it was still queued never
                // raises Started.
                TryToThrowOperationCanceledException(queryId, para);
                this.OnProcessStarted(sourceEventArgs);

                //Validate Parameters
                ThrowOperationCanceledExceptionIfParameterInvalid(sourceEventArgs.Parameter);
                TryToRaiseCompleteEventAndThrowOperationCanceledExceptionIfReset(sourceEventArgs);


                // During this sleep a newer BeginQuery for the same type makes this query stale.
                // With rapid calls, only the last one within the 1500 ms window goes on to query.
                Thread.Sleep(queryDelay);
                TryToThrowOperationCanceledException(queryId, para);
                sourceEventArgs.Result = GetNetworkPathQueryResult(queryId, para);

                //Done
                TryToThrowOperationCanceledException(queryId, para);
                DecreaseRunningCount();//decrease count before OnProcessCompleted or OnProcessAborted

                // Handler exceptions are swallowed here. If they reached the outer catch, it would
                // decrement the count a second time and raise Aborted after Completed.
                try {
                    if(IsQuerySuccessful(sourceEventArgs.Result)) {
                        OnProcessCompleted(sourceEventArgs);
                    } else {
                        OnProcessAborted(sourceEventArgs);
                    }
                } catch {

                }


            } catch(OperationCanceledException) {
                // Stale, reset or parameter-less queries end here without raising any event.
                DecreaseRunningCount();
                //Query is aborted or reset by other parameter
                //Process Aborted
            } catch(Exception e) {
                DecreaseRunningCount();
                sourceEventArgs.Result = new NetworkPathQueryResult {
                    Error = e,
                    Status = NetworkPathQueryingStatus.ErrorOccurred,
                };
                //Error has happened
                //Process Aborted
                this.OnProcessAborted(sourceEventArgs);
            }
        }

        /// <summary>
        /// Prefers ServerName, then ServerAddress, then this machine's DNS host name. If that
        /// lookup fails, it keeps "localhost".
        /// </summary>
        private string GetServerNameOrAddress(ServerStatusModel serverStatusModel) {
            string nameOrAddress = "localhost";
            if(!string.IsNullOrEmpty(serverStatusModel.ServerName)) {
                nameOrAddress = serverStatusModel.ServerName;
            } else if(!string.IsNullOrEmpty(serverStatusModel.ServerAddress)) {
                nameOrAddress = serverStatusModel.ServerAddress;
            } else {
                try {
                    nameOrAddress = Dns.GetHostName();
                } catch {
                }
            }
            return nameOrAddress;
        }

        private string GetRemoteDatabaseFilePathInLocalServer(string serverNameOrAddress) {
            // For server "srv" this gives \\srv\ElvaRia$\CVDB.mdb.
            return string.Format("\\\\{0}\\ElvaRia$\\CVDB.mdb", serverNameOrAddress);
        }

        private string GetRemoteBinaryDirPathInLocalServer(string serverNameOrAddress) {
            return string.Format("\\\\{0}\\ElvaRiaData$\\", serverNameOrAddress);
        }

        private string GetRemoteLocalCacheDirPathInLocalServer(string serverNameOrAddress) {
            // For server "srv" this gives \\srv\ElvaRiaLocalCache$\.
            return string.Format("\\\\{0}\\ElvaRiaLocalCache$\\", serverNameOrAddress);
        }

        /// <summary>
        /// Reads remoteDatabasePath under HKLM in read-only mode. A missing key or value gives an
        /// empty string, which tells the caller to use the default share. Non-string values are
        /// converted with ToString.
        /// </summary>
        private string GetRemoteDatabaseFilePathInLocalServer() {
            var path = string.Empty;
            using(var key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library", false)) {
                if(key != null) {
                    var value = key.GetValue("remoteDatabasePath");
                    if(value != null) {
                        path = value.ToString();
                    }
                }
            }
            return path;
        }

        private string GetRemoteBinaryDirPathInLocalServer() {
            var path = string.Empty;
            using(var key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library", false)) {
                if(key != null) {
                    var value = key.GetValue("remoteDataPath");
                    if(value != null) {
                        path = value.ToString();
                    }
                }
            }
            return path;
        }

        /// <summary>
        /// True only when CvNetEx reports a non-empty local cache path for this machine.
        /// </summary>
        private bool DoesLocalCacheExistInLocalServer() {
            using(var cvnetEx = new CvNetEx()) {
                if(string.IsNullOrEmpty(cvnetEx.GetLocalLibraryServerLocalCacheDataPath())) {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Same lookup as the other registry readers, using the RemoteLocalCachePath value. An
        /// empty result tells the caller to use the default cache share.
        /// </summary>
        private string GetRemoteLocalCacheDirPathInLocalServer() {
            var path = string.Empty;
            using(var key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ElvaRia\\ElvaRia Library", false)) {
                if(key != null) {
                    var value = key.GetValue("RemoteLocalCachePath");
                    if(value != null) {
                        path = value.ToString();
                    }
                }
            }
            return path;
        }

        /// <summary>
        /// Created in the constructor with the parent provider and disposed in Dispose.
        /// </summary>
        private ServiceContainer services;

        private EventHandler<NetworkPathQueryEventArgs> processStarted;

        private EventHandler<NetworkPathQueryEventArgs> processAborted;

        private EventHandler<NetworkPathQueryEventArgs> processCompleted;

        /// <summary>
        /// Delay in milliseconds before each asynchronous query runs.
        /// </summary>
        private int queryDelay;

        private bool disposed;

        /// <summary>
        /// Filled once in the constructor with one entry per known path type. Afterwards only the
        /// counters inside the entries change.
        /// </summary>
        private System.Collections.Generic.Dictionary<NetworkPathTypes, QueryTrack> queryTracks;

        /// <summary>
        /// Number of workers currently between their start and their decrement. It is changed only
        /// through Interlocked.
        /// </summary>
        private int runningCount;

    }
}
