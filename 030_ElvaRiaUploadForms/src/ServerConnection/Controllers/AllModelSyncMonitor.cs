/*
 * Tracks whether a set of registered connection-setting models still holds unsaved edits, and
 * writes those edits to the local machine's registry and to a server settings service when asked.
 * Models register through IModelSyncMonitor.Register and are subscribed to once, each one going
 * into a list for its type. Their Synchronized property changes update one shared
 * modelsSynchronized flag and raise ModelSynchronizationStatusChanged when the overall state
 * flips. Registered operation controllers raise the same event whenever a query starts, completes
 * or aborts, so listeners can re-check DoOperationsFinish and AreModelsReady. Save writes each
 * unsynchronized model, marks it synchronized, then recomputes the flag and notifies once.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using System.ComponentModel.Design;
using System.Windows.Forms.Design;
using Microsoft.Win32;
using System.IO;

namespace ElvaRia.Upload.Forms.ServerConnection.Controllers
{
    internal class AllModelSyncMonitor : IDisposable, IServiceProvider, IModelSyncMonitor
    {
        /// <summary>
        /// Key path under HKEY_LOCAL_MACHINE that every registry save opens or creates; writing
        /// there normally needs administrative rights.
        /// </summary>
        private const string ElvaRiaRegistryRootPath = "SOFTWARE\\ElvaRia\\ElvaRia Library";

        private bool disposed = false;
        /// <summary>
        /// Child container built on the parent provider, so a service not added here is resolved
        /// from the parent. It is disposed in Dispose(bool).
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// True while no registered model reports unsaved changes; it starts true because an empty
        /// monitor has nothing to save.
        /// </summary>
        private bool modelsSynchronized;

        #region Monitoring fields.

        /// <summary>
        /// Backing delegate for the explicitly implemented ModelSynchronizationStatusChanged event,
        /// invoked only through OnModelSynchronizationStatusChanged.
        /// </summary>
        private EventHandler modelSynchronizationStatusChangedHandler;
        /// <summary>
        /// One list per model type; each model appears at most once because the Register overloads
        /// check Contains before adding and subscribing.
        /// </summary>
        List<NetworkAccessModel> networkAccessModels;
        List<NetworkPathModel> networkPathModels;
        List<ServerStatusModel> serverStatusModels;
        #endregion

        #region constructor and destructors.

        public AllModelSyncMonitor(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            modelsSynchronized = true;

            networkAccessModels = new List<NetworkAccessModel>();
            networkPathModels = new List<NetworkPathModel>();
            serverStatusModels = new List<ServerStatusModel>();
        }

        /// <summary>
        /// The finalizer runs only when Dispose() was never called, since Dispose() suppresses
        /// finalization.
        /// </summary>
        ~AllModelSyncMonitor()
        {
            // Perform necessary cleanups.

            // Dispose management and/or unmanagd resources.
            Dispose(false);
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            // Perform necessary cleanups.

            // Dispose management and/or unmanagd resources.
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Guarded by the disposed flag so repeated calls do nothing; any exception thrown while
        /// disposing the container is swallowed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }

                disposed = true;
            }
        }
        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Answers lookups from the child container, which falls back to the parent provider given
        /// to the constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }
        #endregion

        #region IModelSyncMonitor Members

        event EventHandler IModelSyncMonitor.ModelSynchronizationStatusChanged
        {
            add { modelSynchronizationStatusChangedHandler += value; }
            remove { modelSynchronizationStatusChangedHandler -= value; }
        }

        /// <summary>
        /// Lets callers force listeners to refresh without any model or operation state changing.
        /// </summary>
        void IModelSyncMonitor.SignalStatus()
        {
            OnModelSynchronizationStatusChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Returns true only when neither the network path querier nor the server status querier
        /// reports IsRunning. Both services must be resolvable, because each lookup result is used
        /// without a null check.
        /// </summary>
        bool IModelSyncMonitor.DoOperationsFinish()
        {
            var networkPathQuerier = this.GetService<INetworkPathQuerier>();
            if (networkPathQuerier.IsRunning())
            {
                return false;    
            }

            var serverStatusQuerier = this.GetService<IServerStatusQuerier>();
            if (serverStatusQuerier.IsRunning())
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns true only when both queriers are idle, every model passes AreAllModelsValid, and
        /// at least one registered model has unsaved changes (modelsSynchronized is false). For
        /// example, a fully saved set with valid results returns false because there is nothing
        /// pending.
        /// </summary>
        bool IModelSyncMonitor.AreModelsReady()
        {
            var networkPathQuerier = this.GetService<INetworkPathQuerier>();
            if (networkPathQuerier.IsRunning())
            {
                return false;    
            }

            var serverStatusQuerier = this.GetService<IServerStatusQuerier>();
            if (serverStatusQuerier.IsRunning())
            {
                return false;
            }

            if (!AreAllModelsValid())
            {
                return false;
            }

            if (modelsSynchronized)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Dispatches on the runtime type to the matching private overload; a model of any other
        /// type is silently ignored and never tracked.
        /// </summary>
        void IModelSyncMonitor.Register(ModelBase model)
        {
            if (model is NetworkAccessModel)
            {
                Register((NetworkAccessModel)model);
            }
            else if (model is NetworkPathModel)
            {
                Register((NetworkPathModel)model);                
            }
            else if (model is ServerStatusModel)
            {
                Register((ServerStatusModel)model);                
            }
        }

        /// <summary>
        /// An object implementing both querier interfaces gets both sets of handlers. Registering
        /// the same controller twice subscribes twice, so each of its events would then notify
        /// listeners twice.
        /// </summary>
        void IModelSyncMonitor.Register(IOperationController operationCtrl)
        {
            RegisterOperationController(operationCtrl);
        }

        bool IModelSyncMonitor.AreModelsSynchronized()
        {
            return modelsSynchronized;
        }

        void IModelSyncMonitor.Save()
        {
            SaveAllModels();
        }
        #endregion

        #region Monitoring methods.
        
        /// <summary>
        /// Passes this monitor as the sender; nothing happens when no listener is attached.
        /// </summary>
        private void OnModelSynchronizationStatusChanged(EventArgs e)
        {
            if (modelSynchronizationStatusChangedHandler != null)
            {
                modelSynchronizationStatusChangedHandler(this, e);
            }
        }

        /// <summary>
        /// The Contains check keeps the model from being added twice and from receiving a second
        /// PropertyChanged subscription.
        /// </summary>
        void Register(NetworkAccessModel networkAccessModel)
        {
            if (!networkAccessModels.Contains(networkAccessModel))
            {
                networkAccessModels.Add(networkAccessModel);
                networkAccessModel.PropertyChanged += networkAccessModel_PropertyChanged;
            }
        }

        /// <summary>
        /// Only the "Synchronized" property matters. Going unsynchronized clears the shared flag
        /// and notifies, but only on the first transition; going synchronized re-scans every model
        /// and notifies only when all are clean. Example: A goes false (flag false, event raised),
        /// B goes false (no event), A goes true (B still false, so no event), B goes true (all
        /// clean, so the flag becomes true and an event is raised).
        /// </summary>
        void networkAccessModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            string propertyName = e.PropertyName;
            switch (propertyName)
            {
                case "Synchronized":
                    {
                        var networkAccessModel = (NetworkAccessModel)sender;
                        if (networkAccessModel.Synchronized == false)
                        {
                            if (modelsSynchronized)
                            {
                                modelsSynchronized = false;
                                OnModelSynchronizationStatusChanged(EventArgs.Empty);
                            }
                        }
                        else
                        {
                            modelsSynchronized = AreAllModelsSynchronized();
                            if (modelsSynchronized)
                            {
                                OnModelSynchronizationStatusChanged(EventArgs.Empty);
                            }
                        }
                    }
                    break;
            }
        }

        void Register(NetworkPathModel networkPathModel)
        {
            if (!networkPathModels.Contains(networkPathModel))
            {
                networkPathModels.Add(networkPathModel);
                networkPathModel.PropertyChanged += networkPathModel_PropertyChanged;
            }
        }

        /// <summary>
        /// Same transition rules as the network access handler, applied to network path models; all
        /// three handlers share the one modelsSynchronized flag.
        /// </summary>
        void networkPathModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            string propertyName = e.PropertyName;
            switch (propertyName)
            {
                case "Synchronized":
                    {
                        var networkPathModel = (NetworkPathModel)sender;
                        if (networkPathModel.Synchronized == false)
                        {
                            if (modelsSynchronized)
                            {
                                modelsSynchronized = false;
                                OnModelSynchronizationStatusChanged(EventArgs.Empty);
                            }
                        }
                        else
                        {
                            modelsSynchronized = AreAllModelsSynchronized();
                            if (modelsSynchronized)
                            {
                                OnModelSynchronizationStatusChanged(EventArgs.Empty);
                            }
                        }
                    }
                    break;
            }
        }

        void Register(ServerStatusModel serverStatusModel)
        {
            if (!serverStatusModels.Contains(serverStatusModel))
            {
                serverStatusModels.Add(serverStatusModel);
                serverStatusModel.PropertyChanged += serverStatusModel_PropertyChanged;
            }
        }

        /// <summary>
        /// Same transition rules again for server status models, so an unsaved change in any model
        /// type marks the whole set unsynchronized.
        /// </summary>
        void serverStatusModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            string propertyName = e.PropertyName;
            switch (propertyName)
            {
                case "Synchronized":
                    {
                        var serverStatusModel = (ServerStatusModel)sender;
                        if (serverStatusModel.Synchronized == false)
                        {
                            if (modelsSynchronized)
                            {
                                modelsSynchronized = false;
                                OnModelSynchronizationStatusChanged(EventArgs.Empty);
                            }
                        }
                        else
                        {
                            modelsSynchronized = AreAllModelsSynchronized();
                            if (modelsSynchronized)
                            {
                                OnModelSynchronizationStatusChanged(EventArgs.Empty);
                            }
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Each querier lifecycle event simply re-raises the monitor's status event, because a
        /// running query affects DoOperationsFinish and AreModelsReady.
        /// </summary>
        void RegisterOperationController(IOperationController operationCtrl)
        {
            if (operationCtrl is INetworkPathQuerier)
            {
                var networkPathQuerier = (INetworkPathQuerier)operationCtrl;
                networkPathQuerier.ProcessAborted += networkPathQuerier_ProcessAborted;
                networkPathQuerier.ProcessCompleted += networkPathQuerier_ProcessCompleted;
                networkPathQuerier.ProcessStarted += networkPathQuerier_ProcessStarted;
            }

            if (operationCtrl is IServerStatusQuerier)
            {
                var serverStatusQuerier = (IServerStatusQuerier)operationCtrl;
                serverStatusQuerier.ProcessAborted += serverStatusQuerier_ProcessAborted;
                serverStatusQuerier.ProcessCompleted += serverStatusQuerier_ProcessCompleted;
                serverStatusQuerier.ProcessStarted += serverStatusQuerier_ProcessStarted;
            }
        }

        /// <summary>
        /// The query arguments are not inspected; listeners re-query the monitor's state
        /// themselves.
        /// </summary>
        void networkPathQuerier_ProcessAborted(object sender, NetworkPathQueryEventArgs e)
        {
            OnModelSynchronizationStatusChanged(EventArgs.Empty);
        }

        void networkPathQuerier_ProcessCompleted(object sender, NetworkPathQueryEventArgs e)
        {
            OnModelSynchronizationStatusChanged(EventArgs.Empty);
        }

        void networkPathQuerier_ProcessStarted(object sender, NetworkPathQueryEventArgs e)
        {
            OnModelSynchronizationStatusChanged(EventArgs.Empty);
        }

        void serverStatusQuerier_ProcessAborted(object sender, ServerStatusQueryEventArgs e)
        {
            OnModelSynchronizationStatusChanged(EventArgs.Empty);
        }

        void serverStatusQuerier_ProcessCompleted(object sender, ServerStatusQueryEventArgs e)
        {
            OnModelSynchronizationStatusChanged(EventArgs.Empty);
        }

        void serverStatusQuerier_ProcessStarted(object sender, ServerStatusQueryEventArgs e)
        {
            OnModelSynchronizationStatusChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Returns true for empty lists. A network path fails only when it is local, its status is
        /// neither Disabled nor Available, and its linked access model allows remote
        /// administration; otherwise that status is accepted.
        /// </summary>
        bool AreAllModelsValid()
        {
            foreach (var networkPathModel in networkPathModels)
            {
                if (networkPathModel.LocalServer)
                {
                    if ((networkPathModel.NetworkPathStatus != NetworkPathQueryingStatus.Disabled) &&
                        (networkPathModel.NetworkPathStatus != NetworkPathQueryingStatus.Available))
                    {
                        if (networkPathModel.NetworkAccessModel.RemoteAdminAllowed)
                        {
                            return false;
                        }
                    }
                }
            }

            // Only remote server models are checked, and each must have both its server query and
            // its ping query Successful; local server models are always accepted.
            foreach (var serverStatusModel in serverStatusModels)
            {
                if (!serverStatusModel.LocalServer)
                {

                    if (serverStatusModel.ServerStatus != ServerStatusQueryingStatus.Successful)
                    {
                        return false;
                    }

                    if (serverStatusModel.ServerPingStatusModel.ProcessStatus != ServerStatusQueryingStatus.Successful)
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Stops at the first unsynchronized model, checking access models, then path models, then
        /// server models.
        /// </summary>
        bool AreAllModelsSynchronized()
        {
 
            foreach (var networkAccessModel in networkAccessModels)
            {
                if (!networkAccessModel.Synchronized)
                    return false;
            }

            foreach (var networkPathModel in networkPathModels)
            {
                if (!networkPathModel.Synchronized)
                    return false;
            }

            foreach (var serverStatusModel in serverStatusModels)
            {
                if (!serverStatusModel.Synchronized)
                    return false;
            }

            return true;
        }
        #endregion

        #region Saving methods.

        /// <summary>
        /// The value is handed to the server settings service rather than written to the registry
        /// here. That service is fetched with GetService and used without a null check.
        /// </summary>
        void SaveNetworkAccessModelAllowRemoteAdmin(NetworkAccessModel networkAccessModel)
        {
            var serverSettingsManager = this.GetService<IServerSettingManager>();
            var allowRemoteAdmin = networkAccessModel.RemoteAdminAllowed;
            serverSettingsManager.SetAllowRemoteAdmin(allowRemoteAdmin);
        }

        /// <summary>
        /// Only local access models are written; every unsynchronized access model is marked
        /// synchronized whether or not anything was written.
        /// </summary>
        void SaveNetworkAccessModels()
        {
            foreach (var networkAccessModel in networkAccessModels)
            {
                if (!networkAccessModel.Synchronized)
                {
                    if (networkAccessModel.LocalServer)
                    {
                        SaveNetworkAccessModelAllowRemoteAdmin(networkAccessModel);
                    }

                    // RaisingEvent is cleared while Synchronized is set, then restored, so the
                    // per-model PropertyChanged path is bypassed; SaveAllModels recomputes the
                    // flag and notifies once at the end.
                    networkAccessModel.RaisingEvent = false;
                    networkAccessModel.Synchronized = true;
                    networkAccessModel.RaisingEvent = true;
                }
            }
        }
        /// <summary>
        /// CreateSubKey opens the key or creates it if absent, and the using block closes it after
        /// the write.
        /// </summary>
        void SaveBinaryDirPathModel(NetworkPathModel networkPathModel)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ElvaRiaRegistryRootPath))
            {
                string path = networkPathModel.Path;
                // Normalizes the path to end with exactly one separator of that kind: "C:\Data"
                // and "C:\Data\\" both become "C:\Data\". It throws if Path is null.
                path = path.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                key.SetValue("remoteDataPath", path);
            }
        }

        /// <summary>
        /// Written as given, with no separator normalization, since it names a file rather than a
        /// directory.
        /// </summary>
        void SaveDatabaseFilePathModel(NetworkPathModel networkPathModel)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ElvaRiaRegistryRootPath))
            {
                string path = networkPathModel.Path;
                key.SetValue("remoteDatabasePath", path);
            }
        }
        
        void SaveLocalCacheDirPathModel(NetworkPathModel networkPathModel)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ElvaRiaRegistryRootPath))
            {
                string path = networkPathModel.Path;
                path = path.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                // Same trailing-separator normalization as the binary directory path.
                key.SetValue("RemoteLocalCachePath", path);
            }
        }

        /// <summary>
        /// Writes the address and the name to two separate values under the same key.
        /// </summary>
        void SaveRemoteServerStatus(ServerStatusModel serverStatusModel)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ElvaRiaRegistryRootPath))
            {
                string serverAddress = serverStatusModel.ServerAddress;
                string serverName = serverStatusModel.ServerName;
                key.SetValue("remoteServerIP", serverAddress);
                key.SetValue("remoteServerName", serverName);
            }
        }

        /// <summary>
        /// Only local path models of the three known path types are written. Unknown types and
        /// non-local paths are still marked synchronized, so their edits are dropped from pending
        /// state without being stored.
        /// </summary>
        void SaveNetworkModels()
        {
            foreach (var networkPathModel in networkPathModels)
            {
                if(!networkPathModel.Synchronized)
                {
                    switch (networkPathModel.NetworkPathType)
                    {
                        case NetworkPathTypes.BinaryDirPath:
                            {
                                if (networkPathModel.LocalServer)
                                {
                                    SaveBinaryDirPathModel(networkPathModel);
                                }
                            }
                            break;
                        case NetworkPathTypes.DatabaseFilePath:
                            {
                                if (networkPathModel.LocalServer)
                                {
                                    SaveDatabaseFilePathModel(networkPathModel);
                                }
                            }
                            break;
                        case NetworkPathTypes.LocalCacheDirPath:
                            {
                                if (networkPathModel.LocalServer)
                                {
                                    SaveLocalCacheDirPathModel(networkPathModel);
                                }
                            }
                            break;
                    }
                    networkPathModel.RaisingEvent = false;
                    networkPathModel.Synchronized = true;
                    networkPathModel.RaisingEvent = true;
                }
            }
        }

        /// <summary>
        /// Only remote server models are written; local ones are marked synchronized without any
        /// write.
        /// </summary>
        void SaveServerStatusModels()
        {
            foreach (var serverStatusModel in serverStatusModels)
            {
                if (!serverStatusModel.Synchronized)
                {
                    if (!serverStatusModel.LocalServer)
                    {
                        SaveRemoteServerStatus(serverStatusModel);
                    }

                    serverStatusModel.RaisingEvent = false;
                    serverStatusModel.Synchronized = true;
                    serverStatusModel.RaisingEvent = true;
                }
            }
        }

        /// <summary>
        /// Saves access models, then path models, then server models. The flag is then recomputed
        /// from the models and the status event is raised every time, even when nothing was
        /// pending.
        /// </summary>
        void SaveAllModels()
        {
            SaveNetworkAccessModels();
            SaveNetworkModels();
            SaveServerStatusModels();

            modelsSynchronized = AreAllModelsSynchronized();

            OnModelSynchronizationStatusChanged(EventArgs.Empty);
        }
        #endregion


    }
}
