/*
 * Redirects the legacy dashboard route to /admin and logs a warning for each request that reaches
 * an action here. The warning records the full request URL and, when the header is sent, the
 * Referer.
 */
using Microsoft.AspNetCore.Http.Extensions;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Primitives;

namespace ElvaRia.LocalCache.Web.Controllers
{
    public class LegacyRedirectsController : Controller
    {
        private readonly ILogger<LegacyRedirectsController> _logger;

        public LegacyRedirectsController(ILogger<LegacyRedirectsController> logger)
        {
            _logger = logger;
        }

        [HttpGet("dashboard")]
        public IActionResult DashboardToAdmin() => Redirect("/admin");

        /// <summary>
        /// Runs after each action of this controller, so any legacy route added here is logged
        /// without extra code.
        /// </summary>
        public override void OnActionExecuted(ActionExecutedContext context)
        {
            Log();
            base.OnActionExecuted(context);
        }

        private void Log()
        {
            var url = UriHelper.GetDisplayUrl(Request);

            if (Request.Headers.TryGetValue("Referer", out var referer))
            {
                // Referer is StringValues, and ToString joins multiple header values with commas.
                _logger.LogWarning("Legacy Redirect Detected: {Path} Referer: {Referer}", url, referer.ToString());
            }
            else
            {
                _logger.LogWarning("Legacy Redirect Detected: {Path}", url);
            }
        }
    }
}
