/*
 * Wraps a CancellationToken behind IJobCancellationToken so job code can check for or react to
 * cancellation; the constructor is internal, so only this library creates instances.
 */
using System.Threading;
using ElvaRia.LocalCache.JobProcessing.Processes;

namespace ElvaRia.LocalCache.JobProcessing
{
    public class JobCancellationToken : IJobCancellationToken
    {
        internal JobCancellationToken(CancellationToken cancellationToken)
        {
            Token = cancellationToken;
        }

        public bool IsCancellationRequested => Token.IsCancellationRequested;

        public CancellationToken Token { get; }

        public void ThrowIfCancellationRequested()
        {
            Token.ThrowIfCancellationRequested();
        }

        /// <summary>
        /// Used for internal purposes only.
        /// </summary>
        public static IJobCancellationToken ExecutionInstance => null;
    }
}
