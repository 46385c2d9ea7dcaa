/*
 * Declares three internal interfaces for managers: a two-way link between clients and tasks, a
 * file distribution manager keyed by client ID, and the registration interface that
 * LocalLibrarySyncDataNotificationService calls.
 */
using System;
using System.Collections.Concurrent;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Services.Extensions;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services
{
    /// <summary>
    /// The signatures allow lookup from client to task and from task to client, and removal from
    /// either side.
    /// </summary>
    interface IClientManager<TClient, TTask>
    {
        Guid RegisterClient(Guid clientId);
        void UnregisterClient(Guid clientId);
        bool IsClientRegistered(Guid clientId);

        TClient GetClient(Guid clientId);

        void SetClientTask(Guid clientId, TTask task);
        Guid GetTaskClient(TTask task);

        TTask GetClientTask(Guid clientId);
        void RemoveClientTask(Guid clientId);
        void RemoveTaskClient(TTask task);
    }

    interface IFileDistributionServiceManager
    {
        Guid RegisterClient(Guid clientId);
        void UnregisterClient(Guid clientId);

        LibraryOnlineFileInfo GetNextFile(Guid clientId);
        FileSearchProgress GetFileSearchProgress(Guid clientId);
    }

    interface INotificationManager
    {
        Guid RegisterClient(Guid id);
        void UnregisterClient(Guid id);
    }
}
