/*
 * Serves the setup wizard pages and starts the sign-in for setup. Each page action renders a view
 * with a titled SetupViewModel, and most set CurrentStep so the view knows which step is active.
 * Auth maps a region to a tenant and redirects the browser to the configured authorization server
 * with an authorization-code request.
 */
using System;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Config.Internal;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers.Setup
{
    [Route("setup")]
    public class SetupController : BaseController<SetupViewModel>
    {
        private readonly InternalConfiguration _internalConfiguration;
        private readonly IApplicationConfiguration _applicationConfiguration;

        public SetupController(InternalConfiguration internalConfiguration, IApplicationConfiguration applicationConfiguration)
        {
            _internalConfiguration = internalConfiguration;
            _applicationConfiguration = applicationConfiguration;
        }

        [Route("")]
        [HttpGet]
        public ActionResult Index()
        {
            return View("Index", GetViewModel("ElvaRia Local Cache Setup"));
        }

        [Route("start")]
        public ActionResult Start()
        {
            // Start renders nothing itself and sends the browser straight to the credentials step.
            return new RedirectResult("/setup/credentials");
        }

        [Route("auth")]
        public IActionResult Auth(string region, string returnUrl)
        {
            string tenant;

            // Only au, nz and uk are accepted, and each maps to the same tenant string. Anything
            // else, including null, returns 400 before any redirect is built.
            switch (region)
            {
                case "au":
                    tenant = "au";
                    break;
                case "nz":
                    tenant = "nz";
                    break;
                case "uk":
                    tenant = "uk";
                    break;
                default:
                    return BadRequest();
            }

            // state holds the device's own secure-port address followed by returnUrl with its
            // leading slashes removed. For example, "/setup/device-name" ends as
            // ":{SecurePort}/setup/device-name". A null returnUrl leaves the path empty.
            var state = $"{"https://device.mediabox.example"}:{_applicationConfiguration.SecurePort}/{returnUrl?.TrimStart('/')}";

            var uri = new UriBuilder(_internalConfiguration.Urls.Auth);

            // Path and Query replace whatever the configured auth URL held, so only its scheme,
            // host and port are kept.
            uri.Path = "connect/authorize";
            // Only state is escaped because it contains a full URL; the client id and redirect URL
            // are inserted exactly as configured.
            uri.Query =
                $"client_id={_internalConfiguration.OAuth.ClientId}" +
                $"&redirect_uri={_internalConfiguration.OAuth.RedirectUrl}" +
                "&response_type=code" +
                "&scope=localcacheapi.device offline_access" +
                $"&state={Uri.EscapeDataString(state)}" +
                $"&acr_values=tenant:{tenant}";

            return new RedirectResult(uri.ToString());
        }

        [Route("device-name")]
        public ActionResult DeviceName()
        {
            return View("DeviceName", GetViewModel("Set up device", m =>
            {
                m.CurrentStep = SetupStep.DeviceName;
            }));
        }

        [Authorize(Policy = "AllowBeforeSetup")]
        [Route("proxy")]
        public ActionResult Proxy()
        {
            return View("Proxy", GetViewModel("Configure a proxy"));
        }

        [Route("credentials")]
        public ActionResult Credentials()
        {
            return View("Credentials", GetViewModel("Set admin credentials", m =>
            {
                m.CurrentStep = SetupStep.Credentials;
            }));
        }

        [Route("storage-location")]
        public ActionResult StorageLocation()
        {
            return View("StorageLocation", GetViewModel("Add storage location", m =>
            {
                m.CurrentStep = SetupStep.StorageLocation;
            }));
        }
    }
}
