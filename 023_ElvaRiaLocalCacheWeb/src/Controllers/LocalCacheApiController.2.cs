/*
 * Reports the state of the socket connection to signed-in users. It turns the communication
 * service's status into the Status, Message, Description and ErrorCode shape that the client
 * reads.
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

        [Route("status")]
        [HttpGet]
        public IActionResult GetSocketStatus()
        {
            var currentStatus = _communicationService.GetCurrentStatus();
            // A status value with no mapping makes FromConnectionStatus throw, so the request
            // fails instead of returning a response.
            var response = GetSocketStatusResponse.FromConnectionStatus(currentStatus);
            return Ok(response);
        }
    }
}
