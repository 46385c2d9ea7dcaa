/*
 * Contract for refreshing all data models or one record's model by ID, clearing the record model
 * cache, and signalling when a process starts, completes or aborts.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    using System;

    internal interface IDataModelController
    {
        event EventHandler<DataModelControllerEventArgs> ProcessStarted;
        event EventHandler<DataModelControllerEventArgs> ProcessCompleted;
        event EventHandler<DataModelControllerEventArgs> ProcessAborted;

        void UpdateDataModels();
        void UpdateRecordModel(int recordId);
        void ClearRecordModelCache();
    }
}
