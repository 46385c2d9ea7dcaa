/*
 * Limiter awaited per byte count, cancellable, with an Enabled flag.
 */
using System.Threading;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Caching.Utils
{
    public interface IThrottler
    {
        bool Enabled { get; }

        Task ThrottleAsync(int bytes, CancellationToken cancellationToken);
    }
}
