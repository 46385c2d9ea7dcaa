/*
 * Reads, tests and saves the HTTP proxy settings. Saving first turns an omitted password into the
 * stored one. Then, when the proxy is enabled, it runs the same reachability test that the test
 * endpoint exposes, and it refuses to store settings that fail. Reads strip the password before
 * the settings are returned to the client.
 */
using System;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Exceptions.Proxy;
using ElvaRia.LocalCache.Common.HealthCheck;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models.Responses;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers
{
    [Authorize(Policy = "AllowBeforeSetup")]
    [Route("api/settings/proxy")]
    public class ProxySettingsApiController : BaseApiController
    {
        private readonly IProxyProvider _proxyProvider;
        private readonly IHealthCheckService _healthCheckService;

        public ProxySettingsApiController(IProxyProvider proxyProvider, IHealthCheckService healthCheckService)
        {
            _proxyProvider = proxyProvider;
            _healthCheckService = healthCheckService;
        }

        [Route("")]
        [HttpPost]
        public async Task<IActionResult> SetProxySettings([FromBody] ProxySettings proxySetting)
        {
            if (proxySetting == null)
                return BadRequest(new ErrorResponse("Proxy settings required"));

            // A null password means keep what is stored, so a client that edits other fields after
            // a GET, which blanks the password, keeps the saved one. With nothing stored, the
            // password stays null.
            if (proxySetting.Password == null)
            {
                var existingSettings = _proxyProvider.GetProxySettings();
                proxySetting.Password = existingSettings?.Password;
            }
            else
            {
                proxySetting.Password = proxySetting.Password;
            }

            // Testing before SetHttpProxy means a proxy that cannot reach the remote resource is
            // never saved, while a disabled proxy is saved without a test.
            if (proxySetting.UseProxy)
            {
                var proxyTestResponse = await TestProxy(proxySetting).ConfigureAwait(false);
                if (!proxyTestResponse.Success)
                {
                    return BadRequest(new ErrorResponse("Proxy test failed. " + proxyTestResponse.Http.Message));
                }
            }

            try
            {
                _proxyProvider.SetHttpProxy(proxySetting);
                return Ok();
            }
            catch (ArgumentException ae)
            {
                return BadRequest(new ErrorResponse("Invalid parameter " + ae.ParamName));
            }
            catch
            {
                return StatusCode(500, new ErrorResponse("Failed to set proxy"));
            }
        }

        [Route("")]
        [HttpGet]
        public IActionResult GetProxySettings()
        {
            var settings = _proxyProvider.GetProxySettings();
            // Clearing the password keeps it out of the response body.
            settings.Password = null;
            return Ok(settings);
        }

        [Route("test")]
        [HttpPost]
        public async Task<IActionResult> TestProxySettings([FromBody] ProxySettings proxySetting)
        {
            if (proxySetting == null)
                return BadRequest(new ErrorResponse("Proxy settings required"));

            // With UseProxy false there is no proxy to test, so the request is rejected with 400
            // before any network call.
            if (!proxySetting.UseProxy)
                return BadRequest(new ErrorResponse("UseProxy is false. Nothing to test"));

            try
            {
                var testProxyResponse = await TestProxy(proxySetting).ConfigureAwait(false);
                return Ok(testProxyResponse);
            }
            catch (ArgumentException ae)
            {
                return BadRequest(new ErrorResponse("Invalid parameter " + ae.ParamName));
            }
        }

        private async Task<ProxyTestResponse> TestProxy(ProxySettings proxySettings)
        {
            // Passing RequestAborted cancels the test if the client disconnects; the response's
            // overall Success comes from this single HTTP result.
            var httpResult = await _healthCheckService.RemoteResourceReachable(proxySettings, Request.HttpContext.RequestAborted).ConfigureAwait(false);

            return new ProxyTestResponse
            {
                Http = new ProxyTestResult(httpResult.Healthy, httpResult.Description)
            };
        }
    }
}
