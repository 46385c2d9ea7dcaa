using System;

namespace ElvaRia.LocalCache.Sockets.Models.MessageQueue
{
    /// <summary>
    /// General message holders
    /// </summary>
    public class Message
    {
        /// <summary>
        /// Unique id of the message
        /// </summary>
        public Guid Id { get; set; }
        /// <summary>
        /// A message data
        /// </summary>
        public string Data { get; set; }
        /// <summary>
        /// A date when the message expires
        /// </summary>
        public DateTimeOffset ExpireOn { get; set; }
        /// <summary>
        /// A date when the message was created
        /// </summary>
        public DateTimeOffset DateCreated { get; set; }
    }
}
