using System;
using Nito.AsyncEx;

namespace ElvaRia.LocalCache.Sockets.Models
{
    /// <summary>
    /// A socket response holder
    /// </summary>
    public class SocketResponse
    {
        /// <summary>
        /// Each response gets a fresh Guid id, so concurrent requests can be matched to their
        /// replies.
        /// </summary>
        public SocketResponse()
        {
            RequestId = Guid.NewGuid().ToString();
            // Created unset; waiting on it blocks until whoever holds the response sets it after
            // storing Result.
            Completion = new AsyncManualResetEvent();
        }

        /// <summary>
        /// A unique id of the request
        /// </summary>
        public string RequestId { get; }
        /// <summary>
        /// A signal that task request has been handled
        /// </summary>
        public AsyncManualResetEvent Completion { get; }
        /// <summary>
        /// A result of the execution
        /// </summary>
        public object Result { get; set; }
    }
}
