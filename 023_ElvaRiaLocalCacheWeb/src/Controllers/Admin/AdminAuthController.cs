/*
 * Serves the admin login page, checks submitted credentials against the local auth service, and
 * signs the user in or out with cookie authentication. The GET login page sends users who are
 * already authenticated straight to /admin. A failed POST shows the same view again with an error
 * message. Both paths build their model through GetViewModel, so the page title and login state
 * are set the same way.
 */
using ElvaRia.LocalCache.Common.Auth.Local;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models.Admin;
using ElvaRia.LocalCache.Web.Utils;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers.Admin
{
    /// <summary>
    /// ServiceFilter resolves the filter from the service container, so the filter can take
    /// injected dependencies.
    /// </summary>
    [ServiceFilter(typeof(SetupRequiredAttribute))]
    [Route("admin")]
    public class AdminAuthController : BaseController<LoginViewModel>
    {
        private const string LoginView = "~/Views/Admin/Login.cshtml";

        private readonly ILocalAuthService _authService;

        public AdminAuthController(ILocalAuthService authService)
        {
            _authService = authService;
        }

        [Route("login")]
        [HttpGet]
        public IActionResult Login()
        {
            if (HttpContext.User.Identity.IsAuthenticated)
            {
                return Redirect("/admin");
            }

            return View(LoginView, GetViewModel("Login"));
        }

        [Route("logout")]
        [HttpGet]
        public async System.Threading.Tasks.Task<IActionResult> Logout()
        {
            // Clears the authentication cookie for the "Cookies" scheme before redirecting back to
            // the login page.
            await HttpContext.SignOutAsync("Cookies").ConfigureAwait(false);
            return Redirect("/admin/login");
        }

        [Route("login")]
        [HttpPost]
        public async System.Threading.Tasks.Task<IActionResult> Login(
            string username, string password)
        {
            // On a failed check the login view is shown again, with the error text set through the
            // callback overload of GetViewModel.
            if (!_authService.CheckPassword(username, password))
            {
                return View(LoginView, GetViewModel("Login", m =>
                {
                    m.LoginErrorMessage = "Invalid Username and/or Password";
                }));
            }

            await AuthHelpers.SignIn(HttpContext, username).ConfigureAwait(false);

            return Redirect("/admin");
        }

        /// <summary>
        /// Sets only the title and the current request's authentication state; POST Login adds its
        /// error message afterwards through the callback overload.
        /// </summary>
        protected override T GetViewModel<T>(string pageTitle)
        {
            var viewModel = new T
            {
                PageTitle = pageTitle,
                IsLoggedIn = HttpContext.User.Identity.IsAuthenticated,
            };
            return viewModel;
        }
    }
}
