/*
 * Exposes HTTP endpoints to read, test and save the outbound proxy configuration under the
 * AllowBeforeSetup policy. Saving first normalises the credentials, then validates the settings.
 * If the proxy is enabled, it also checks that a remote resource can be reached through it, using
 * the health check service. Only then are the settings handed to the proxy provider. Testing runs
 * the same validation and check but saves nothing. Reading blanks the password before returning
 * it.
 */
using System.Threading.Tasks;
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

        public ProxySettingsApiController(
            IProxyProvider proxyProvider,
            IHealthCheckService healthCheckService)
        {
            _proxyProvider = proxyProvider;
            _healthCheckService = healthCheckService;
        }

        [Route("")]
        [HttpPost]
        public async Task<IActionResult> SetProxySettings([FromBody] ProxySettings proxySetting)
        {
            if (proxySetting == null)
            {
                return BadRequest(new ErrorResponse("Proxy settings required"));
            }

            // Copy password from existing config if not changed
            if (proxySetting.UseProxy && proxySetting.UseAuthentication)
            {
                // A null password means the client left it unchanged, so the stored one is kept;
                // GET never returns the password, so a client editing other fields has none to
                // send back.
                if (proxySetting.Password == null)
                {
                    var current = _proxyProvider.GetProxySettings();
                    // If no settings are stored yet, current is null and the password stays null.
                    proxySetting.Password = current?.Password;
                }
                else
                {
                    proxySetting.Password = proxySetting.Password;
                }
            }
            else
            {
                // Without an enabled proxy with authentication, the credentials are cleared so
                // none are saved.
                proxySetting.Username = null;
                proxySetting.Password = null;
            }

            // Validate the input so that any exception thrown by .NET is only
            // used for debugging and not used to inform UI
            var isValid = proxySetting.TryValidate(out var errorString);
            if (!isValid)
            {
                return BadRequest(new ErrorResponse(errorString));
            }

            // A disabled proxy skips the test, so turning the proxy off is saved without any
            // network check.
            if (proxySetting.UseProxy)
            {
                // Test the proxy settings
                var result = await TestProxy(proxySetting).ConfigureAwait(false);
                // A failed test returns 400 with the health check's description appended, and
                // nothing is saved.
                if (!result.Success)
                {
                    return BadRequest(new ErrorResponse($"Proxy test failed. {result.Http.Message}"));
                }
            }

            // Let's apply the new settings
            try
            {
                _proxyProvider.SetHttpProxy(proxySetting);
                return Ok();
            }
            catch (System.ArgumentException ex)
            {
                // Argument errors from the provider report only the parameter name; any other
                // failure becomes a generic 500.
                return BadRequest(new ErrorResponse($"Invalid parameter {ex.ParamName}"));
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
            var proxy = _proxyProvider.GetProxySettings();
            // The password is never sent to the client, which is why saving treats a null password
            // as unchanged.
            proxy.Password = null;
            return Ok(proxy);
        }


        [Route("test")]
        [HttpPost]
        public async Task<IActionResult> TestProxySettings([FromBody] ProxySettings proxySetting)
        {
            if (proxySetting == null)
            {
                return BadRequest(new ErrorResponse("Proxy settings required"));
            }

            // Unlike saving, testing needs UseProxy and does not reuse the stored password, so an
            // authenticated proxy must be tested with its password included.
            if (!proxySetting.UseProxy)
            {
                return BadRequest(new ErrorResponse("UseProxy is false. Nothing to test"));
            }

            var isValid = proxySetting.TryValidate(out var errorString);
            if (!isValid)
            {
                return BadRequest(new ErrorResponse(errorString));
            }

            try
            {
                var result = await TestProxy(proxySetting).ConfigureAwait(false);
                return Ok(result);
            }
            catch (System.ArgumentException ex)
            {
                return BadRequest(new ErrorResponse($"Invalid parameter {ex.ParamName}"));
            }
        }

        private async Task<ProxyTestResponse> TestProxy(ProxySettings proxySettings)
        {
            // Passes the request's abort token, so the reachability check can be cancelled if the
            // client disconnects.
            var result = await _healthCheckService.RemoteResourceReachable(proxySettings, Request.HttpContext.RequestAborted).ConfigureAwait(false);

            // Wraps the health result's flag and description as the Http entry; the save path
            // reads its Message for the error text.
            return new ProxyTestResponse
            {
                Http = new ProxyTestResult(result.Healthy, result.Description),
            };
        }
    }
}
