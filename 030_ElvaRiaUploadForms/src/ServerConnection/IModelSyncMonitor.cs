/*
 * Tracks whether the registered models and operation controllers are synchronized, ready and
 * finished, saves state, and signals status changes through an event.
 */
namespace ElvaRia.Upload.Forms.ServerConnection
{
    using System;
    using ElvaRia.Upload.Forms;

    internal interface IModelSyncMonitor
    {
        event EventHandler ModelSynchronizationStatusChanged;

        bool AreModelsSynchronized();
        bool AreModelsReady();
        bool DoOperationsFinish();

        void Register(ModelBase model);
        void Register(IOperationController operationCtrl);

        void Save();
        void SignalStatus();
    }
}
