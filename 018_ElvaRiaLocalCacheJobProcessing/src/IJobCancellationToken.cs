/*
 * Exposes a job's cancellation token, with polling and throw-on-cancel helpers.
 */
using System.Threading;

namespace ElvaRia.LocalCache.JobProcessing
{
    public interface IJobCancellationToken
    {
        bool IsCancellationRequested { get; }
        CancellationToken Token { get; }
        void ThrowIfCancellationRequested();
    }
}
