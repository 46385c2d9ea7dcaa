/*
 * Keeps an old dashboard URL working by redirecting it to /admin. It logs a warning after every
 * action of this controller, so remaining uses of legacy links can be traced, and it includes the
 * referring page when the browser sent one.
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
        public IActionResult DashboardToAdmin()
        {
            // Redirect answers with a 302 pointing at /admin.
            return Redirect("/admin");
        }

        public override void OnActionExecuted(ActionExecutedContext context)
        {
            // This override runs after each action in this controller, so any action added here is
            // logged as well.
            Log();
            base.OnActionExecuted(context);
        }

        private void Log()
        {
            string path = Request.GetDisplayUrl();
            if (Request.Headers.TryGetValue("Referer", out StringValues referer))
            {
                _logger.LogWarning("Legacy Redirect Detected: {Path} Referer: {Referer}", path, referer.ToString());
            }
            else
            {
                _logger.LogWarning("Legacy Redirect Detected: {Path}", path);
            }
        }
    }
}
