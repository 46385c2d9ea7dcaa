namespace ElvaRia.Upload.Components.Controller.Configuration
{
    /// <summary>
    /// Represents the records to be synced.
    /// </summary>
    public class RecordSyncInfo
    {
        /// <summary>
        /// Gets or sets the entity ID.
        /// </summary>
        public int ID { get; set; }

        /// <summary>
        /// Gets or sets the Sync time.
        /// </summary>
        public long SyncTime { get; set; }

        /// <summary>
        /// Gets or sets the value of the Sync column.
        /// </summary>
        public string MetaValue { get; set; }
    }
}
