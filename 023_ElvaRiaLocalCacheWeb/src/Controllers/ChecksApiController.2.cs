/*
 * Exposes health checks as JSON under api/checks. One endpoint awaits a single remote reachability
 * check, and the other runs a writability check on every application path. Both turn each
 * HealthCheckResult into a CheckResult that carries its Healthy flag and Description. Both answer
 * 200 whatever the outcome, so callers must read Success rather than the status code.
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
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Web.Controllers
{
    [Route("api/checks")]
    public class ChecksApiController : BaseApiController
    {
        private readonly IHealthCheckService _healthCheckService;
        private readonly IApplicationPaths _paths;

        public ChecksApiController(
            IHealthCheckService healthCheckService, 
            IApplicationPaths paths)
        {
            _healthCheckService = healthCheckService;
            _paths = paths;
        }

        [HttpGet("http/api")]
        public Task<IActionResult> CheckHttpLocalCacheApi()
        {
            // No cancellation token is passed, so this check is not tied to the request's abort
            // signal and runs to completion even if the client goes away.
            return DoCheckAsync(() => _healthCheckService.RemoteResourceReachable(CancellationToken.None));
        }

        [HttpGet("disk")]
        public IActionResult CheckDirectoryWritable()
        {
            return DoChecks(_paths.GetAllPaths(), path => _healthCheckService.CheckDirectoryWritable(path));
        }

        private async Task<IActionResult> DoCheckAsync(Func<Task<HealthCheckResult>> checkFunc)
        {
            var result = await checkFunc().ConfigureAwait(false);
            return Ok(new CheckResult { Success = result.Healthy, Message = result.Description });
        }

        private IActionResult DoChecks<T>(IEnumerable<T> resources, Func<T, HealthCheckResult> checkFunc)
        {
            // Select is lazy, so the directory checks run when the OK result is serialized; they
            // give one CheckResult per path, and an empty array when there are no paths.
            var toReturn = resources.Select(checkFunc).Select(r => new CheckResult { Success = r.Healthy, Message = r.Description });
            return Ok(toReturn);
        }
    }
}
