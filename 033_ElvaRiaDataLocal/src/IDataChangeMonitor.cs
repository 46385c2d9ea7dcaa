using System;

namespace ElvaRia.Data.Local
{
    /// <summary>
    /// A mechanism that notify underlying data source chage.
    /// </summary>
    public interface IDataChangeMonitor
    {
        /// <summary>
        /// This event notifies change of underlying data by
        /// sending MD5 value thru DataChangedEventArgs.
        /// </summary>
        event EventHandler<DataChangedEventArgs> DataChanged;

        /// <summary>
        /// Start monitoring the library storage file.
        /// </summary>
        void StartMonitoring();

        /// <summary>
        /// Stop monitoring for performance consideration.
        /// Should be called when reloading the db.
        /// </summary>
        void StopMonitoring();
    }
}
