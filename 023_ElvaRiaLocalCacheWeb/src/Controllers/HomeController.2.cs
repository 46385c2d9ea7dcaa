/*
 * Serves the page shown to unsupported browsers, and gives it a link back to this service built
 * from the machine's current IP address and the configured port.
 */
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Networking;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers
{
    public class HomeController : BaseController<BrowserSupportViewModel>
    {
        private readonly INetworkingService _networkingService;
        private readonly IApplicationConfiguration _applicationConfiguration;

        public HomeController(INetworkingService networkingService, IApplicationConfiguration applicationConfiguration)
        {
            _networkingService = networkingService;
            _applicationConfiguration = applicationConfiguration;
        }

        [Route("browser-not-supported")]
        [HttpGet]
        public IActionResult BrowserNotSupported()
        {
            string externalLink = $"http://{_networkingService.CurrentIpAddress}:{_applicationConfiguration.Port}";
            // The lambda sets the link on the view model that the base class creates under the
            // given page title.
            return View(nameof(BrowserNotSupported), GetViewModel<BrowserSupportViewModel>("Browser not supported", model =>
            {
                model.ExternalLink = externalLink;
            }));
        }
    }
}
