/*
 * Serves the browser-not-supported page. Its view model gets an http address built from the
 * networking service's current IP address and port.
 */
using ElvaRia.LocalCache.Common.Networking;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers
{
    public class HomeController : BaseController<BrowserSupportViewModel>
    {
        private readonly INetworkingService _networkingService;

        public HomeController(INetworkingService networkingService)
        {
            _networkingService = networkingService;
        }
        
        [HttpGet, Route("browser-not-supported")]
        public IActionResult BrowserNotSupported()
        {
            string externalLink = $"http://{_networkingService.CurrentIpAddress}:{_networkingService.Port}";
            
            return View("BrowserNotSupported", GetViewModel<BrowserSupportViewModel>("Browser not supported", model =>
            {
                model.ExternalLink = externalLink;
            }));     
        }
    }
}
