/*
 * Wires this web library into an ASP.NET Core host in two steps. The service-collection overload
 * registers the controllers, the embedded file provider, cookie authentication and helper
 * services. The application-builder overload adds static files and authentication to the pipeline,
 * using the IFileProvider that the first overload registered, so the service overload must run
 * first. SetupRequiredAttribute sends requests to /setup while the application still needs setup.
 */
using System;
using System.Reflection;
using ElvaRia.LocalCache.Web.Services;
using ElvaRia.LocalCache.Web.Utils;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Authentication.Cookies;
using ElvaRia.LocalCache.Common.Application;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.FileProviders;

namespace ElvaRia.LocalCache.Web
{
    public static class ServiceExtensions
    {
        public static void UseLocalCacheWeb(this IServiceCollection services, IMvcBuilder mvcBuilder)
        {
            var assembly = typeof(ServiceExtensions).GetTypeInfo().Assembly;
            // Adding the assembly as an application part lets MVC find the controllers compiled
            // into this library.
            mvcBuilder.AddApplicationPart(assembly);

            var fileProvider = new EmbeddedFileProvider(assembly);
            services.AddSingleton<IFileProvider>(fileProvider);

            services.AddSingleton<SetupRequiredAttribute>();

            services.Configure<RazorViewEngineOptions>(options =>
            {
                // Clearing the list first means Razor views are looked up only in this assembly's
                // embedded resources, not on disk.
                options.FileProviders.Clear();
                options.FileProviders.Add(fileProvider);
            });

            // The scheme name "Cookies" has to match the one AuthHelpers.SignIn uses, or sign-in
            // and authentication would refer to different schemes.
            services
                .AddAuthentication("Cookies")
                .AddCookie(options =>
                {
                    options.LoginPath = "/admin/login";
                    options.LogoutPath = "/admin/logout";
                    options.Cookie.Name = "cvlocalcache.admin";
                    options.Events = new CookieAuthenticationEvents()
                    {
                        OnRedirectToLogin = context =>
                        {
                            // For example, an unauthenticated GET of /api/localcache/status gets a
                            // bare 401, while an unauthenticated request for an admin page is sent
                            // to /admin/login.
                            if (context.Request.Path.StartsWithSegments("/api") && context.Response.StatusCode == 200)
                            {
                                // prevent authorization failure from returning 200 to api endpoints
                                context.Response.StatusCode = 401;
                            }
                            else
                            {
                                // default redirect
                                context.Response.Redirect(context.RedirectUri);
                            }

                            return System.Threading.Tasks.Task.CompletedTask;
                        }
                    };
                });

            services.AddSingleton<AssetHelper>();
            services.AddSingleton<ILocalCacheInfoService, LocalCacheInfoService>();
        }

        /// <summary>
        /// Static files are added before authentication, so a request that matches an embedded file
        /// is answered without the authentication middleware running.
        /// </summary>
        public static void UseLocalCacheWeb(this IApplicationBuilder app)
        {
            // serve embedded static files
            app.UseStaticFiles(new StaticFileOptions
            {
                FileProvider = app.ApplicationServices.GetRequiredService<IFileProvider>()
            });
            
            // authentication
            app.UseAuthentication();
        }
    }

    public class SetupRequiredAttribute : Attribute, IAuthorizationFilter
    {
        private readonly IApplicationState _applicationState;

        /// <summary>
        /// The filter is registered as a singleton, so this one IApplicationState is read on every
        /// request it guards.
        /// </summary>
        public SetupRequiredAttribute(IApplicationState applicationState)
        {
            _applicationState = applicationState;
        }

        public void OnAuthorization(AuthorizationFilterContext context)
        {
            // Setting context.Result ends the request before the action runs; once setup is done,
            // the filter leaves the request alone.
            if (_applicationState.RequiresSetup)
            {
                context.Result = new RedirectResult("/setup");
            }
        }
    }
}
