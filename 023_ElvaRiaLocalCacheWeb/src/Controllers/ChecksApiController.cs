/*
 * Exposes diagnostic endpoints under api/checks. Remote sites are checked concurrently for
 * reachability, each path from the application paths is checked for writability, and the secure
 * local ping URL is built from the configured port. The checks go through shared helpers that copy
 * each HealthCheckResult's Healthy and Description values into a CheckResult.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.HealthCheck;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models.Responses;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers
{
    [Route("api/checks")]
    public class ChecksApiController : BaseApiController
    {
        private readonly IHealthCheckService _healthCheckService;
        private readonly IApplicationPaths _paths;
        private readonly IApplicationConfiguration _applicationConfiguration;

        public ChecksApiController(IHealthCheckService healthCheckService, IApplicationPaths paths, IApplicationConfiguration applicationConfiguration)
        {
            _healthCheckService = healthCheckService;
            _paths = paths;
            _applicationConfiguration = applicationConfiguration;
        }

        /// <summary>
        /// Passes CancellationToken.None, so a client disconnect does not stop pending reachability
        /// checks.
        /// </summary>
        [HttpGet("http/api")]
        public Task<IActionResult> CheckHttpLocalCacheApi() => DoChecksAsync(_healthCheckService.GetHealthCheckSites(),
            site => _healthCheckService.RemoteResourceReachable(site, CancellationToken.None));


        [HttpGet("disk")]
        public IActionResult CheckDirectoryWritable() => DoChecks(_paths.GetAllPaths(),
            path => _healthCheckService.CheckDirectoryWritable(path));

        /// <summary>
        /// Returns the URL as plain content rather than a redirect; for example, with SecurePort
        /// 8443 the body ends in :8443/ping.
        /// </summary>
        [HttpGet("local-site")]
        public IActionResult GetSecureLocalCacheLocalSite() => Content($"https://local.service-host.example:{_applicationConfiguration.SecurePort}/ping");
        

        private async Task<IActionResult> DoCheckAsync(Func<Task<HealthCheckResult>> checkFunc)
        {
            var result = await checkFunc().ConfigureAwait(false);

            var responseResult = new CheckResult
            {
                Success = result.Healthy, Message = result.Description,
            };

            return Ok(responseResult);
        }

        private async Task<IActionResult> DoChecksAsync<T>(IEnumerable<T> resources, Func<T, Task<HealthCheckResult>> checkFunc)
        {
            // Task.WhenAll runs every check concurrently and keeps the results in input order. If
            // any check throws, the await rethrows it and no response is built. Empty input yields
            // an empty JSON array.
            var results = await Task.WhenAll(resources.Select(checkFunc));
            
            var responseResult = results.Select(r => new CheckResult
            {
                Success = r.Healthy, Message = r.Description,
            });
            return Ok(responseResult);
        }

        private IActionResult DoChecks<T>(IEnumerable<T> resources, Func<T, HealthCheckResult> checkFunc)
        {
            // Select is deferred, so the directory checks run only when the response is enumerated
            // during serialization, after this method returns.
            var results = resources.Select(checkFunc);

            var responseResult = results.Select(r => new CheckResult
            {
                Success = r.Healthy, Message = r.Description,
            });

            return Ok(responseResult);
        }
    }
}
