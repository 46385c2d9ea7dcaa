/*
 * Reads, tests and saves the HTTP proxy settings as a JSON API under api/settings/proxy. A POST
 * fills in a missing password from the stored settings, checks the proxy when UseProxy is set,
 * then stores it through the proxy provider. A GET returns the stored settings with the password
 * cleared. The test endpoint runs the same check as the POST and returns its result instead of
 * saving. Both checks go through TestProxy, which asks the health check service whether the local
 * cache API URL is reachable through the given settings.
 */
using ElvaRia.LocalCache.Common.Config.Internal;
using ElvaRia.LocalCache.Common.HealthCheck;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Web.Models.Responses;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Web.Controllers
{
    [Authorize(Policy = "AllowBeforeSetup")]
    [Route("api/settings/proxy")]
    public class SettingsController : Controller
    {
        #region Constructor

        private readonly IProxyProvider _proxyProvider;
        private readonly InternalConfiguration _internalConfiguration;
        private readonly IHealthCheckService _healthCheckService;

        public SettingsController(
            IProxyProvider proxyProvider,
            InternalConfiguration internalConfiguration,
            IHealthCheckService healthCheckService
        )
        {
            _proxyProvider = proxyProvider;
            _internalConfiguration = internalConfiguration;
            _healthCheckService = healthCheckService;
        }

        #endregion

        #region Actions

        [Route("")]
        [HttpPost]
        public async Task<IActionResult> SetProxySettings([FromBody] ProxySettings proxySetting)
        {
            if (proxySetting == null)
                return BadRequest(new ErrorResponse("Proxy settings required"));

            // backend doesn't return password for users in GET response
            // if empty, keep the password from before, but don't delete

            if (proxySetting.Password == null)
            {
                // A null password means "unchanged", so the stored one is reused; if no settings
                // are stored yet, the password stays null.
                ProxySettings proxySettings = _proxyProvider.GetProxySettings();
                proxySetting.Password = proxySettings?.Password;
            }
            else
                proxySetting.Password = proxySetting.Password;

            // The proxy is only tested when it is turned on; a failed test returns 400 with the
            // test's description and nothing is saved.
            if (proxySetting.UseProxy)
            {
                // test the proxy settings
                var test = await TestProxy(proxySetting).ConfigureAwait(continueOnCapturedContext: false);
                if (!test.Success)
                    return BadRequest(new ErrorResponse($"Proxy test failed. {test.Http.Message}"));
            }

            try
            {
                // ArgumentException from the provider becomes a 400 naming the bad parameter; any
                // other exception becomes a 500.
                _proxyProvider.SetHttpProxy(proxySetting);
                return Ok();
            }
            catch (ArgumentException ae)
            {
                return BadRequest(new ErrorResponse($"Invalid parameter {ae.ParamName}"));
            }
            catch
            {
                return StatusCode(500, new ErrorResponse($"Failed to set proxy"));
            }
        }

        [Route("")]
        [HttpGet]
        public IActionResult GetProxySettings()
        {
            // Remove password from response
            ProxySettings proxySettings = _proxyProvider.GetProxySettings();
            proxySettings.Password = null;

            return Ok(proxySettings);
        }

        [Route("test")]
        [HttpPost]
        public async Task<IActionResult> TestProxySettings([FromBody] ProxySettings proxySetting)
        {
            if (proxySetting == null)
                return BadRequest(new ErrorResponse("Proxy settings required"));

            // A disabled proxy has nothing to check, so this returns 400 rather than a result.
            if (!proxySetting.UseProxy)
                return BadRequest(new ErrorResponse("UseProxy is false. Nothing to test"));

            try
            {
                // Only ArgumentException is caught here; other exceptions from the check leave
                // this action uncaught.
                var result = await TestProxy(proxySetting).ConfigureAwait(continueOnCapturedContext: false);
                return Ok(result);
            }
            catch (ArgumentException ae)
            {
                return BadRequest(new ErrorResponse($"Invalid parameter {ae.ParamName}"));
            }
        }

        /// <summary>
        /// Passes the request's abort token so a client disconnect cancels the reachability check;
        /// the health result's Healthy and Description become the Http part of the response.
        /// </summary>
        private async Task<ProxyTestResponse> TestProxy(ProxySettings proxySettings)
        {
            var reachable = await _healthCheckService.RemoteResourceReachable(_internalConfiguration.Urls.LocalCacheApi, proxySettings, Request.HttpContext.RequestAborted)
                .ConfigureAwait(continueOnCapturedContext: false);

            return new ProxyTestResponse
            {
                Http = new ProxyTestResult(reachable.Healthy, reachable.Description)
            };
        }
        #endregion
    }
}
