/*
 * Wires the web layer into a host. The service overload registers the embedded file provider, the
 * setup filter, cookie authentication, two helpers and the MVC parts. The application overload
 * then serves static files from that same provider and turns on authentication. The application
 * overload needs the service overload to have run first, because it resolves IFileProvider with
 * GetRequiredService.
 */
using System.Reflection;
using ElvaRia.LocalCache.Common.Hashing;
using ElvaRia.LocalCache.Web.Services;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Mvc.ApplicationParts;
using Microsoft.AspNetCore.StaticFiles;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.FileProviders;
using ElvaRia.LocalCache.Web.Utils;

namespace ElvaRia.LocalCache.Web
{
    public static class ServiceExtensions
    {
        public static void UseLocalCacheWeb(this IServiceCollection services)
        {
            // Assets are read from this assembly's embedded manifest, not from disk. The provider
            // is registered as the IFileProvider singleton that both AssetHelper and
            // UseStaticFiles receive.
            IFileProvider embeddedFileProvider = new ManifestEmbeddedFileProvider(typeof(ServiceExtensions).GetTypeInfo().Assembly);
            services.AddSingleton(embeddedFileProvider);
            // Registered so the container can build it with its IApplicationState dependency.
            services.AddSingleton<SetupRequiredAttribute>();

            services.AddAuthentication("Cookies")
                .AddCookie(options =>
                {
                    options.LoginPath = "/admin/login";
                    options.LogoutPath = "/admin/logout";
                    options.Cookie.Name = "cvlocalcache.admin";
                    options.Events = new CookieAuthenticationEvents
                    {
                        OnRedirectToLogin = async context =>
                        {
                            // API calls get a 401 status instead of an HTML login redirect. A
                            // response whose status is not 200 falls through to the redirect
                            // branch. For example, an unauthenticated GET to api/localcache/status
                            // returns 401, while an admin page redirects to /admin/login.
                            if (context.Request.Path.StartsWithSegments("/api") && context.Response.StatusCode == 200)
                            {
                                context.Response.StatusCode = 401;
                            }
                            else
                            {
                                context.Response.Redirect(context.RedirectUri);
                            }
                        }
                    };
                });
            
            services.AddSingleton<AssetHelper>();
            services.AddSingleton<ILocalCacheInfoService, LocalCacheInfoService>();

            // MVC discovers only the host's own assembly on .NET Framework: this library's controllers
            // and its compiled views (the shared _ProxyForm here, the pages in ElvaRia.LocalCache.Web.Views)
            // join as application parts.
            services.AddMvcCore().ConfigureApplicationPartManager(manager =>
            {
                var assembly = typeof(ServiceExtensions).GetTypeInfo().Assembly;
                manager.ApplicationParts.Add(new AssemblyPart(assembly));
                manager.ApplicationParts.Add(new CompiledRazorAssemblyPart(assembly));
                foreach (var views in RelatedAssemblyAttribute.GetRelatedAssemblies(assembly, true))
                {
                    manager.ApplicationParts.Add(new CompiledRazorAssemblyPart(views));
                }
            });
        }
        
        public static void UseLocalCacheWeb(this IApplicationBuilder app)
        {
            app.UseStaticFiles(new StaticFileOptions
            {
                FileProvider = app.ApplicationServices.GetRequiredService<IFileProvider>()
            });
            app.UseAuthentication();
        }
    }
}
