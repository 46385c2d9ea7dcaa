namespace ElvaRia.Data.Local
{
    using System;
    using System.Linq;

    /// <summary>
    /// Represents the associated params that raised from a
    /// CVDB.DataChanged event.
    /// </summary>
    /// <seealso cref="CVDB.DataChanged"/>
    public class DataChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Gets/Sets the data stamp,
        /// </summary>
        public Guid DataStamp { get; set; }

        /// <summary>
        /// Gets/Sets the correspoinding time for the changed data.
        /// </summary>
        public DateTime StampTime { get; set; }

        /// <summary>
        /// Empty instance for default value.
        /// </summary>
        public static DataChangedEventArgs Empty;

        /// <summary>
        /// Override ctor for static members initialization.
        /// </summary>
        static DataChangedEventArgs()
        {
            // One shared default instance. Its properties have setters, so a change made through
            // Empty is seen by every user of it.
            Empty = new DataChangedEventArgs();
        }
    }
}
