/*
 * Renders the authenticated admin pages: overview, add storage, proxy settings, cache information
 * and re-authentication. Each action picks a named view and builds its model through GetViewModel,
 * which sets the page title and login state. The information page first awaits the cache info
 * service and puts its result into the model. The re-auth page passes its completed flag through
 * to the view. Every route sits under /admin.
 */
using System.Threading.Tasks;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models.Admin;
using ElvaRia.LocalCache.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers.Admin
{
    /// <summary>
    /// The setup filter and [Authorize] both apply to every action, so none of these pages render
    /// for an anonymous request.
    /// </summary>
    [ServiceFilter(typeof(SetupRequiredAttribute))]
    [Route("admin")]
    [Authorize]
    public class AdminController : BaseController<AdminViewModel>
    {
        private readonly ILocalCacheInfoService _cacheInfoService;

        public AdminController(ILocalCacheInfoService cacheInfoService)
        {
            _cacheInfoService = cacheInfoService;
        }

        [Route("")]
        [HttpGet]
        public IActionResult Index()
        {
            return View("Overview", GetViewModel("Overview"));
        }

        [Route("add-storage")]
        [HttpGet]
        public IActionResult Browser()
        {
            return View("AddStorage", GetViewModel("Create new cache folder"));
        }

        [Route("proxy-settings")]
        [HttpGet]
        public IActionResult ProxySetting()
        {
            return View("ProxySettings", GetViewModel("Proxy Settings"));
        }

        [Route("information")]
        [HttpGet]
        public async Task<IActionResult> Information()
        {
            // The service is awaited before the model is built, so the page renders only after the
            // info is loaded.
            var info = await _cacheInfoService.GetInfoAsync().ConfigureAwait(false);
            return View("Information", GetViewModel<AdminInfoViewModel>("Information", m => m.Data = info));
        }

        [Route("reauth")]
        [HttpGet]
        public IActionResult ReAuthenticate(bool completed = false)
        {
            // completed binds from the request, for example ?completed=true, and is false when
            // absent.
            return View("ReAuthenticate", GetViewModel<ReauthViewModel>("Login to ElvaRia", m => m.Completed = completed));
        }

        /// <summary>
        /// Each call creates a new model of the requested type; callers that need extra data set it
        /// through the callback overload.
        /// </summary>
        protected override T GetViewModel<T>(string pageTitle)
        {
            var model = new T
            {
                PageTitle = pageTitle,
                IsLoggedIn = HttpContext.User.Identity.IsAuthenticated,
            };
            return model;
        }
    }
}
