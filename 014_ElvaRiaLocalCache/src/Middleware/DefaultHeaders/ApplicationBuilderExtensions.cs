/*
 * Adds an IApplicationBuilder extension that rejects null arguments, then wraps the given options
 * with Options.Create and registers DefaultHeadersMiddleware with them, so the middleware receives
 * them as IOptions.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Options;
using System;

namespace ElvaRia.LocalCache.Middleware.DefaultHeaders
{
    public static class ApplicationBuilderExtensions
    {
        public static void UseDefaultHeaders(this IApplicationBuilder app, DefaultHeadersMiddlewareOptions options)
        {
            if (app == null)
            {
                throw new ArgumentNullException(nameof(app));
            }

            if (options == null)
            {
                throw new ArgumentNullException(nameof(options));
            }

            app.UseMiddleware<DefaultHeadersMiddleware>(Options.Create(options));
        }
    }
}
