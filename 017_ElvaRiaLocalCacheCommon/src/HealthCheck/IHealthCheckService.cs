/*
 * Declares health probes that return HealthCheckResult. Remote reachability can be checked by URL,
 * by proxy settings, or by both, and each of these is awaited with a cancellation token. A
 * synchronous check tests whether a directory is writable, and there is a list of sites to probe.
 */
using ElvaRia.LocalCache.Common.Proxy;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Common.HealthCheck
{
    public enum HealthStatus
    {
        Healthy,
        Unhealthy,
        Unknown
    }

    public interface IHealthCheckService
    {
        Task<HealthCheckResult> RemoteResourceReachable(string url, CancellationToken cancellationToken);
        Task<HealthCheckResult> RemoteResourceReachable(ProxySettings proxySetting, CancellationToken cancellationToken);
        Task<HealthCheckResult> RemoteResourceReachable(string url, ProxySettings proxySetting, CancellationToken cancellationToken);
        HealthCheckResult CheckDirectoryWritable(string dirPath);

        /// <summary>
        /// Returned as a read-only list, so callers cannot change the sites through this reference.
        /// </summary>
        IReadOnlyList<string> GetHealthCheckSites();
    }
}
