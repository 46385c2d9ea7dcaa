/*
 * Returns one of three hard-coded InternalConfiguration sets, chosen by hosting environment:
 * Development, Staging, or Production for everything else. Each set is an expression-bodied
 * property, so every access builds a fresh instance, and a caller that changes the result does not
 * affect later calls to Get. The nested initializers without new assign into the Urls, OAuth and
 * Netty objects that already exist on the instance, so InternalConfiguration must create those
 * itself. All three sets take the OAuth client ids and secrets from InternalResources and use
 * Netty port 10000.
 */
using ElvaRia.LocalCache.Common.Config.Internal;
using ElvaRia.LocalCache.Resources;
using Microsoft.AspNetCore.Hosting;

namespace ElvaRia.LocalCache
{
    internal static class Config
    {
        /// <summary>
        /// Any environment name other than Development or Staging, including custom names, falls
        /// through to Production.
        /// </summary>
        internal static InternalConfiguration Get(IHostingEnvironment environment)
        {
            /* Choose based on environment. */
            if (environment.IsDevelopment())
            {
                /* Development configuration. */
                return Development;
            }

            if (environment.IsStaging())
            {
                /* Staging configuration. */
                return Staging;
            }

            /* Must be production. */
            return Production;
        }

        /// <summary>
        /// Points the API, the SignalR hub and the Netty host at the local machine, but uses the
        /// staging auth server and staging redirect URL.
        /// </summary>
        private static InternalConfiguration Development => new InternalConfiguration
        {
            Urls =
            {
                LocalCacheApi = "http://localhost:9090",
                Auth = "https://staging-auth.vendorapp.example",
                SignalR = "http://localhost:9090/CommandHub"
            },
            OAuth =
            {
                ClientId = InternalResources.ClientId,
                ClientSecret = InternalResources.ClientSecret,
                RedirectUrl = "https://staging.vendortv.example/local-cache/connect",
                ClientIdOnline = InternalResources.ClientIdOnline,
                ClientSecretOnline = InternalResources.ClientSecretOnline
            },
            Netty =
            {
                Port = 10000,
                Host = "127.0.0.1"
            }
        };

        /// <summary>
        /// Puts the API, the SignalR hub and the Netty host on a single staging host.
        /// </summary>
        private static InternalConfiguration Staging => new InternalConfiguration
        {
            Urls =
            {
                LocalCacheApi = "https://staging-api-localcache.vendorapp.example",
                Auth = "https://staging-auth.vendorapp.example",
                SignalR = "https://staging-api-localcache.vendorapp.example/CommandHub"
            },
            OAuth =
            {
                ClientId = InternalResources.ClientId,
                ClientSecret = InternalResources.ClientSecret,
                RedirectUrl = "https://staging.vendortv.example/local-cache/connect",
                ClientIdOnline = InternalResources.ClientIdOnline,
                ClientSecretOnline = InternalResources.ClientSecretOnline
            },
            Netty =
            {
                Port = 10000,
                Host = "staging-api-localcache.vendorapp.example"
            }
        };

        /// <summary>
        /// Unlike Staging, the SignalR hub here is on a different host from the API, and the Netty
        /// host matches the API host.
        /// </summary>
        private static InternalConfiguration Production => new InternalConfiguration
        {
            Urls =
            {
                LocalCacheApi = "https://api-localcache.vendorapp.example",
                Auth = "https://auth.vendorapp.example",
                SignalR = "https://hub-localcache.vendorapp.example/CommandHub"
            },
            OAuth =
            {
                ClientId = InternalResources.ClientId,
                ClientSecret = InternalResources.ClientSecret,
                RedirectUrl = "https://vendortv.example/local-cache/connect",
                ClientIdOnline = InternalResources.ClientIdOnline,
                ClientSecretOnline = InternalResources.ClientSecretOnline
            },
            Netty =
            {
                Port = 10000,
                Host = "api-localcache.vendorapp.example"
            }
        };
    }
}
