/*
 * Returns the socket connection status under api/localcache for signed-in users only. Calls
 * without a login cookie get a 401 from the cookie events set up in ServiceExtensions.
 */
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models.Responses;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers
{
    [Authorize]
    [Route("api/localcache")]
    public class LocalCacheApiController : BaseApiController
    {
        private readonly ICommunicationService _communicationService;

        public LocalCacheApiController(ICommunicationService communicationService)
        {
            _communicationService = communicationService;
        }

        [HttpGet, Route("status")]
        public IActionResult GetSocketStatus()
        {
            // FromConnectionStatus maps the status and throws for any value it has no case for.
            return Ok(GetSocketStatusResponse.FromConnectionStatus(_communicationService.GetCurrentStatus()));
        }
    }
}
