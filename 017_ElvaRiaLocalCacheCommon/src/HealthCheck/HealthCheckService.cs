using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Config.Internal;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Proxy;

namespace ElvaRia.LocalCache.Common.HealthCheck
{
    /// <summary>
    /// A resource is reachable when a GET gets a success status; the cloud API and the auth
    /// server are the sites checked.
    /// </summary>
    public class HealthCheckService : IHealthCheckService
    {
        private readonly IWebClientFactory _webClientFactory;
        private readonly InternalConfiguration _internalConfiguration;

        public HealthCheckService(IWebClientFactory webClientFactory, InternalConfiguration internalConfiguration)
        {
            _webClientFactory = webClientFactory;
            _internalConfiguration = internalConfiguration;
        }

        /// <summary>
        /// Through the proxy that the proxy provider holds.
        /// </summary>
        public Task<HealthCheckResult> RemoteResourceReachable(string url, CancellationToken cancellationToken)
        {
            return CheckAsync(_webClientFactory.GetClient(), url, cancellationToken);
        }

        /// <summary>
        /// The first health-check site through the given proxy.
        /// </summary>
        public Task<HealthCheckResult> RemoteResourceReachable(ProxySettings proxySetting, CancellationToken cancellationToken)
        {
            return RemoteResourceReachable(GetHealthCheckSites()[0], proxySetting, cancellationToken);
        }

        public Task<HealthCheckResult> RemoteResourceReachable(string url, ProxySettings proxySetting, CancellationToken cancellationToken)
        {
            return CheckAsync(_webClientFactory.GetClient(new WebClientConfig { Proxy = proxySetting?.ToWebProxy() }), url, cancellationToken);
        }

        /// <summary>
        /// Writes and deletes a temporary file in the folder.
        /// </summary>
        public HealthCheckResult CheckDirectoryWritable(string dirPath)
        {
            try
            {
                var file = Path.Combine(dirPath, "healthcheck-" + Guid.NewGuid().ToString("N") + ".tmp");
                File.WriteAllText(file, "healthcheck");
                File.Delete(file);
                return new HealthCheckResult(HealthStatus.Healthy, $"{dirPath} is writable");
            }
            catch (Exception e)
            {
                return new HealthCheckResult(HealthStatus.Unhealthy, $"{dirPath} is not writable: {e.Message}");
            }
        }

        public IReadOnlyList<string> GetHealthCheckSites()
        {
            return new[] { _internalConfiguration.Urls.LocalCacheApi, _internalConfiguration.Urls.Auth };
        }

        private static async Task<HealthCheckResult> CheckAsync(WebClient client, string url, CancellationToken cancellationToken)
        {
            using (client)
            {
                try
                {
                    var response = await client.ExecuteAsync(new WebClientRequest { Resource = url, Method = HttpMethod.Get }, cancellationToken).ConfigureAwait(false);
                    var status = (int)response.StatusCode;
                    return status >= 200 && status < 300
                        ? new HealthCheckResult(HealthStatus.Healthy, $"{url} is reachable")
                        : new HealthCheckResult(HealthStatus.Unhealthy, $"{url} answered {status} {response.StatusCode}");
                }
                catch (Exception e) when (!(e is OperationCanceledException) || !cancellationToken.IsCancellationRequested)
                {
                    return new HealthCheckResult(HealthStatus.Unhealthy, $"{url} is not reachable: {(e.InnerException ?? e).Message}");
                }
            }
        }
    }
}
