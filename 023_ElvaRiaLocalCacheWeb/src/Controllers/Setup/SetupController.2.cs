/*
 * Renders the setup wizard pages and builds OAuth authorize redirects. The page actions all share
 * the SetupViewModel builder, and the credentials, device-name and storage-location steps set
 * CurrentStep so the view can show progress. Start sends the user straight to the credentials
 * step. Auth targets the configured auth host with the code flow. The two online actions pick a
 * regional host and use the token flow with the online client id.
 */
using System;
using ElvaRia.LocalCache.Common.Config.Internal;
using ElvaRia.LocalCache.Web.Controllers.Primitives;
using ElvaRia.LocalCache.Web.Models;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers.Setup;

[Route("setup")]
public class SetupController : BaseController<SetupViewModel>
{
    private readonly InternalConfiguration _internalConfiguration;

    public SetupController(InternalConfiguration internalConfiguration)
    {
        _internalConfiguration = internalConfiguration;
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
        // Start has no view of its own; it only forwards to the credentials step.
        return new RedirectResult("/setup/credentials");
    }

    [Route("auth")]
    public IActionResult Auth()
    {
        var uriBuilder = new UriBuilder(_internalConfiguration.Urls.Auth);
        // Assigning Path and Query replaces any path or query already in the configured auth URL.
        uriBuilder.Path = "connect/authorize";
        // Code flow: state carries this host's /setup/start URL with a fixed http scheme, so the
        // callback can lead back into the wizard.
        uriBuilder.Query = $"client_id={_internalConfiguration.OAuth.ClientId}&redirect_uri={_internalConfiguration.OAuth.RedirectUrl}&response_type=code&scope=localcacheapi.device offline_access&state=http://{Request.Host}/setup/start";
        return new RedirectResult(uriBuilder.ToString());
    }
    
    [Route("auth/popup")]
    public IActionResult AuthPopup(string region)
    {
        var domain = "";

        // A region other than "au", "nz" or "uk", including none at all, leaves domain as an empty
        // string.
        switch (region)
        {
            case "au":
                domain = _internalConfiguration.OAuth.OnlineAU;
                break;
            case "nz":
                domain = _internalConfiguration.OAuth.OnlineNZ;
                break;
            case "uk":
                domain = _internalConfiguration.OAuth.OnlineUK;
                break;
        }

        var uriBuilder = new UriBuilder(domain);
        uriBuilder.Path = "oauth/authorize";
        // Token flow that redirects back to this host's /auth/blank using the scheme of the
        // current request.
        uriBuilder.Query = $"client_id={_internalConfiguration.OAuth.ClientIdOnline}&scope=localcacheapi.device offline_access&response_type=token&redirect_uri={Request.Scheme}://{Request.Host}/auth/blank";
        // A port of -1 tells UriBuilder to leave the port out and use the scheme's default.
        uriBuilder.Port = -1;

        return new RedirectResult(uriBuilder.ToString());
    }
    
    [Route("auth/online")]
    public IActionResult AuthOnline(string region, string returnUrl)
    {
        var domain = "";

        switch (region)
        {
            case "au":
                domain = _internalConfiguration.OAuth.OnlineAU;
                break;
            case "nz":
                domain = _internalConfiguration.OAuth.OnlineNZ;
                break;
            case "uk":
                domain = _internalConfiguration.OAuth.OnlineUK;
                break;
        }

        var uriBuilder = new UriBuilder(domain);
        uriBuilder.Path = "oauth/authorize";
        // Unlike the popup, this uses the configured online redirect URL and puts returnUrl after
        // this host in state, with http fixed as the scheme.
        uriBuilder.Query = $"client_id={_internalConfiguration.OAuth.ClientIdOnline}&scope=localcacheapi.device offline_access&response_type=token&redirect_uri={_internalConfiguration.OAuth.OnlineRedirectUrl}&state=http://{Request.Host}{returnUrl}";
        uriBuilder.Port = -1;

        return new RedirectResult(uriBuilder.ToString());
    }

    [Route("device-name")]
    public ActionResult DeviceName()
    {
        return View("DeviceName", GetViewModel("Set up device", m =>
        {
            // CurrentStep stays None on pages that don't set it, such as Index and Proxy.
            m.CurrentStep = SetupStep.DeviceName;
        }));
    }

    /// <summary>
    /// This is the only action here with an authorization policy; the class itself has no Authorize
    /// attribute.
    /// </summary>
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
