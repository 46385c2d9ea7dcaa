/*
 * Middleware that adds configured default response headers without overwriting any header the app
 * sets itself. It registers an OnStarting callback before passing the request on. The headers are
 * therefore added just before the response is sent, after later middleware and actions have had
 * their chance to set values.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Options;
using Microsoft.Extensions.Primitives;

namespace ElvaRia.LocalCache.Middleware.DefaultHeaders
{
    public class DefaultHeadersMiddleware
    {
        private readonly RequestDelegate _next;
        private readonly DefaultHeadersMiddlewareOptions _options;

        public DefaultHeadersMiddleware(RequestDelegate next, IOptions<DefaultHeadersMiddlewareOptions> options)
        {
            _next = next;
            // Options are read once here, so later configuration changes do not reach this
            // instance.
            _options = options.Value;
        }

        public Task Invoke(HttpContext context)
        {
            context.Response.OnStarting(() =>
            {
                foreach (var header in _options.DefaultHeaders)
                {
                    if (!context.Response.Headers.ContainsKey(header.Key))
                        context.Response.Headers.Add(header.Key, header.Value);
                }

                return Task.CompletedTask;
            });

            return _next(context);
        }
    }

    public class DefaultHeadersMiddlewareOptions
    {
        public IDictionary<string, StringValues> DefaultHeaders { get; set; } = new Dictionary<string, StringValues>();
    }
}
