/*
 * Tracks clients of a duplex notification service and the one sync task assigned to each, both
 * keyed by client Guid. Each interface method holds clientAccessToken through ThreadSafeAccessor
 * for its whole body. It then calls private helpers that touch the two dictionaries directly, so
 * those helpers assume the token is already held. Registration stores the current operation's
 * callback channel under a fresh Guid. Looking up a client's task, or a task's client, first
 * probes that client with a test notification, and a client that cannot be reached is dropped
 * along with its task.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Runtime.Remoting.Contexts;
using System.ServiceModel;
using System.Web;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services.Models;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    class ThreadSafeLibraryNotificationClientManager : IDisposable, IServiceProvider, IClientManager<LibraryNotificationClient, ClientSyncTask>
    {
        private bool disposed = false;

        private ServiceContainer services = null;

        private int clientAccessToken = 0;

        /// <summary>
        /// Registered clients by id; an entry is added only by RegisterNewClient and removed by
        /// UnregisterClient.
        /// </summary>
        private Dictionary<Guid, LibraryNotificationClient> clientList = new Dictionary<Guid, LibraryNotificationClient>();
        /// <summary>
        /// At most one task per client id; an id here need not be in clientList, since
        /// SetClientTask does not check registration.
        /// </summary>
        private Dictionary<Guid, ClientSyncTask> taskList = new Dictionary<Guid, ClientSyncTask>();

        /// <summary>
        /// Created once per manager and sent as the DataStamp of every probe notification.
        /// </summary>
        private Guid testDataStamp = Guid.NewGuid();
        /// <summary>
        /// Passed to ActionExtension.TryToDo as the timeout and interval arguments of each probe,
        /// together with contactInterval.
        /// </summary>
        private int contactTimeout = 5000;
        private int contactInterval = 1000;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the owned service container once; a throwing container is ignored so the
        /// disposed flag is still set and later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed == false)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                    // Ignore Dispose exception when handle fail to dispose its service
                }

                disposed = true;
            }
        }

        #region IServiceProvider Members

        Object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null) return services.GetService(serviceType);
            else return null;
        }

        #endregion

        #region IClientManager<LibraryNotificationClient> Members

        /// <summary>
        /// The passed id is used only to drop an earlier registration and task; a new Guid is
        /// always issued, so callers must switch to the returned id. Guid.Empty or an unknown id
        /// simply leads to a plain new registration.
        /// </summary>
        Guid IClientManager<LibraryNotificationClient, ClientSyncTask>.RegisterClient(Guid clientId)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                if (this.IsClientRegistered(clientId) == true)
                {
                    this.UnregisterClient(clientId);
                }
                this.RemoveClientExistingTask(clientId);

                Guid newClientId = this.RegisterNewClient();
                return newClientId;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }

        void IClientManager<LibraryNotificationClient, ClientSyncTask>.UnregisterClient(Guid clientId)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                if (this.IsClientRegistered(clientId) == true)
                {
                    this.UnregisterClient(clientId);
                }
                this.RemoveClientExistingTask(clientId);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }

        bool IClientManager<LibraryNotificationClient, ClientSyncTask>.IsClientRegistered(Guid clientId)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                bool isRegistered = this.IsClientRegistered(clientId);
                return isRegistered;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }

        /// <summary>
        /// Returns null for Guid.Empty or an unknown id; unlike GetClientTask, no contact probe is
        /// made.
        /// </summary>
        LibraryNotificationClient IClientManager<LibraryNotificationClient, ClientSyncTask>.GetClient(Guid clientId)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                if (this.IsClientRegistered(clientId) == true)
                {
                    LibraryNotificationClient client = clientList[clientId];
                    return client;
                }
                else return null;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }

        /// <summary>
        /// Stores the task even when clientId is not registered, replacing any task already held
        /// for that id.
        /// </summary>
        void IClientManager<LibraryNotificationClient, ClientSyncTask>.SetClientTask(Guid clientId, ClientSyncTask task)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                // Replace or assign old task
                this.SetExistingClientTask(clientId, task);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }

        /// <summary>
        /// Guid.Empty comes back both when no client holds the task and when its owner failed the
        /// probe and was removed with its task, so callers cannot tell these apart.
        /// </summary>
        Guid IClientManager<LibraryNotificationClient, ClientSyncTask>.GetTaskClient(ClientSyncTask task)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                // Check client availability before returning task client id
                Guid taskClient = this.GetTaskClientId(task);
                if (taskClient != Guid.Empty)
                {
                    bool isContactable = this.IsClientContactable(taskClient);
                    if (isContactable == false)
                    {
                        this.UnregisterClient(taskClient);
                        this.RemoveClientExistingTask(taskClient);
                        return Guid.Empty;
                    }
                }

                return taskClient;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }

        /// <summary>
        /// An unregistered or unreachable client gets null and loses any stored task; a reachable
        /// client with no task also gets null.
        /// </summary>
        ClientSyncTask IClientManager<LibraryNotificationClient, ClientSyncTask>.GetClientTask(Guid clientId)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                // Check client availability before returning client task
                bool isContactable = this.IsClientContactable(clientId);
                if (isContactable == false)
                {
                    this.UnregisterClient(clientId);
                    this.RemoveClientExistingTask(clientId);
                    return null;
                }

                ClientSyncTask task = this.GetClientExistingTask(clientId);
                return task;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }

        void IClientManager<LibraryNotificationClient, ClientSyncTask>.RemoveClientTask(Guid clientId)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                this.RemoveClientExistingTask(clientId);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }

        void IClientManager<LibraryNotificationClient, ClientSyncTask>.RemoveTaskClient(ClientSyncTask task)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref clientAccessToken);

                // Do nothing
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref clientAccessToken);
            }
        }
        #endregion

        public ThreadSafeLibraryNotificationClientManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~ThreadSafeLibraryNotificationClientManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// Guid.Empty short-circuits to false, so it can never act as a client key.
        /// </summary>
        private bool IsClientRegistered(Guid clientId)
        {
            if (clientId == Guid.Empty) return false;

            if (clientList.ContainsKey(clientId)) return true;
            else return false;
        }

        /// <summary>
        /// Must run inside a service operation, since the callback channel comes from
        /// OperationContext.Current, which is null outside one; IsClientContactable later uses the
        /// stored channel.
        /// </summary>
        private Guid RegisterNewClient()
        {
            Guid clientId = Guid.NewGuid();
            DateTime registeredTime = DateTime.UtcNow;
            INotificationServiceCallback callbackReference = OperationContext.Current.GetCallbackChannel<INotificationServiceCallback>();
            LibraryNotificationClient client = new LibraryNotificationClient()
            {
                ID = clientId,
                RegistrationTime = registeredTime,
                CallbackReference = callbackReference
            };
            clientList.Add(clientId, client);

            return clientId;
        }

        private void UnregisterClient(Guid clientId)
        {
            clientList.Remove(clientId);
        }

        /// <summary>
        /// Adds or overwrites, so a client never holds more than one task.
        /// </summary>
        private void SetExistingClientTask(Guid clientId, ClientSyncTask task)
        {
            if (taskList.ContainsKey(clientId))
            {
                taskList[clientId] = task;
            }
            else
            {
                taskList.Add(clientId, task);
            }
        }

        private ClientSyncTask GetClientExistingTask(Guid clientId)
        {
            if (taskList.ContainsKey(clientId))
            {
                ClientSyncTask task = taskList[clientId];
                return task;
            }
            else return null;
        }

        /// <summary>
        /// Linear scan using Equals on each stored task; with no match, FirstOrDefault yields a
        /// default pair whose Key is Guid.Empty. If two clients hold equal tasks, enumeration order
        /// decides which id is returned.
        /// </summary>
        private Guid GetTaskClientId(ClientSyncTask task)
        {
            Guid clientId = taskList.FirstOrDefault(p => p.Value.Equals(task)).Key;
            return clientId;
        }

        private void RemoveClientExistingTask(Guid clientId)
        {
            if (taskList.ContainsKey(clientId))
            {
                taskList.Remove(clientId);
            }
        }

        /// <summary>
        /// Removes the task from the first client found holding it; an Empty id from the lookup
        /// removes nothing.
        /// </summary>
        private void RemoveExistingTaskClient(ClientSyncTask task)
        {
            Guid taskClient = this.GetTaskClientId(task);
            if (taskClient != Guid.Empty && taskList.ContainsKey(taskClient))
            {
                taskList.Remove(taskClient);
            }
        }

        /// <summary>
        /// Returns false without any call for an unknown client or a missing callback channel.
        /// Otherwise it sends a probe carrying the client id, this manager's stamp and the
        /// registration time through ActionExtension.TryToDo. Any exception escaping that call is
        /// logged and counted as unreachable.
        /// </summary>
        private bool IsClientContactable(Guid clientId)
        {
            if (clientList.ContainsKey(clientId) == false) return false;

            LibraryNotificationClient client = clientList[clientId];
            if(client.CallbackReference == null) return false;

            try
            {
                NotificationInfo notification = new NotificationInfo()
                {
                    ClientID = clientId,
                    DataStamp = testDataStamp,
                    Time = client.RegistrationTime
                };

                ActionExtension.TryToDo(() =>
                {
                    client.CallbackReference.NotifyClient(notification);
                }, contactTimeout, contactInterval);
            }
            catch (Exception e)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(e, "Error occurred while trying to contact client.", "{15DFAC8B-1D14-42ED-B5D6-0F10DCF7FFB3}");
                return false;
            }

            return true;
        }
    }
}
