/*
 * Carries the shutdown token for background loops.
 */
using System;
using System.Threading;

namespace ElvaRia.LocalCache.JobProcessing.Processes
{
    class BackgroundProcessContext
    {
        public BackgroundProcessContext(CancellationToken cancellationToken)
        {
            CancellationToken = cancellationToken;
        }

        public CancellationToken CancellationToken { get; }
        
        public bool IsShutdownRequested => CancellationToken.IsCancellationRequested;

        /// <summary>
        /// Sleeps up to timeout but wakes as soon as shutdown is requested, because the token's
        /// wait handle is signaled on cancel.
        /// </summary>
        public void Wait(TimeSpan timeout)
        {
            CancellationToken.WaitHandle.WaitOne(timeout);
        }
    }
}
