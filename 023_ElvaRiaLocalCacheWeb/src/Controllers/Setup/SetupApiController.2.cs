/*
 * Backs the setup wizard's JSON endpoints. admin-user checks the body, stores the admin
 * credentials and signs the caller in at once. device registers this machine with the remote API
 * under the requested name, or the machine name when none is given, then keeps the name and token
 * that come back. The root POST marks setup complete and then tries to enable the application.
 */
using System.Threading.Tasks;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.ApiClient.Models;
using ElvaRia.LocalCache.ApiClient.Models.Primitives;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Auth.Local;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models.Requests.Setup;
using ElvaRia.LocalCache.Web.Utils;
using Microsoft.AspNetCore.Mvc;
using Newtonsoft.Json.Linq;

namespace ElvaRia.LocalCache.Web.Controllers.Setup;

[Route("api/setup")]
public class SetupApiController : BaseApiController
{
    private readonly ILocalAuthService _localAuthService;
    private readonly IApplicationState _applicationState;
    private readonly IDeviceStore _deviceStore;
    private readonly ILocalCacheApiClient _localCacheApiClient;

    public SetupApiController(
        ILocalAuthService localAuthService,
        IApplicationState applicationState,
        IDeviceStore deviceStore,
        ILocalCacheApiClient localCacheApiClient
    )
    {
        _localAuthService = localAuthService;
        _applicationState = applicationState;
        _deviceStore = deviceStore;
        _localCacheApiClient = localCacheApiClient;
    }

    [Route("admin-user")]
    [HttpPost]
    public async Task<IActionResult> SetAdminUser([FromBody] SetUserRequest request)
    {
        // The null-conditional covers a missing body as well as a blank username, and the username
        // is checked before the password, so only the first missing field is reported.
        if (string.IsNullOrWhiteSpace(request?.Username))
        {
            return BadRequest(new ErrorResponse("Username required"));
        }

        if (string.IsNullOrWhiteSpace(request.Password))
        {
            return BadRequest(new ErrorResponse("Password required"));
        }

        _localAuthService.SetUser(request.Username, request.Password);
        // The new admin is signed in straight after the credentials are stored, so the later
        // wizard steps run as that user.
        await AuthHelpers.SignIn(HttpContext, request.Username).ConfigureAwait(false);

        return Ok();
    }

    /// <summary>
    /// With no HTTP verb attribute, this route accepts any method.
    /// </summary>
    [Route("device")]
    public async Task<IActionResult> SetDevice([FromBody] SetDeviceRequest request)
    {
        var machineName = System.Environment.MachineName;

        if (!string.IsNullOrWhiteSpace(request?.Name))
        {
            machineName = request.Name;
        }

        var deviceResponse = await _localCacheApiClient.RegisterDevice(device: new BaseDevice()
        {
            DeviceName = machineName
        }).ConfigureAwait(false);

        // The name stored is the one the API returns, which may differ from the one requested.
        _deviceStore.SetDevice(deviceResponse.DeviceName, deviceResponse.Token);

        return Ok();
    }

    [Route("")]
    [HttpPost]
    public IActionResult Complete()
    {
        // Setup is flagged complete before TryEnable runs.
        _applicationState.SetupComplete();
        _applicationState.TryEnable();
        return Ok();
    }
}
