/*
 * Root and health endpoints. Index sends visitors to /setup while IApplicationState.RequiresSetup
 * is true and to /admin once setup is done. Ping returns plain-text "PONG" under the "ALL" CORS
 * policy and the "Never" response cache profile.
 */
using System.Text;
using ElvaRia.LocalCache.Common.Application;
using Microsoft.AspNetCore.Cors;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Controllers
{
    public class HomeController : Controller
    {
        private readonly IApplicationState _applicationState;

        public HomeController(IApplicationState applicationState)
        {
            _applicationState = applicationState;
        }

        [Route("")]
        [HttpGet]
        public ActionResult Index()
        {
            if (_applicationState.RequiresSetup)
            {
                return Redirect("/setup");
            }

            return Redirect("/admin");
        }

        [EnableCors("ALL")]
        [ResponseCache(CacheProfileName = "Never")]
        [Route("ping")]
        public ActionResult Ping()
        {
            return Content("PONG", "text/plain", Encoding.UTF8);
        }
    }
}
