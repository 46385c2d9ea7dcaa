/*
 * Creates WebClient instances, with or without a base URL, from either a config it builds itself
 * or one the caller supplies. Configs it builds take their proxy from the proxy provider, while
 * supplied configs keep whatever proxy they already carry. Every path goes through
 * AddDefaultHeaders, which makes sure a header collection exists and adds a User-Agent carrying
 * the application version when none is set.
 */
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Proxy;

namespace ElvaRia.LocalCache.Common.Http
{
    public class WebClientFactory : IWebClientFactory
    {
        private readonly IProxyProvider _proxyProvider;
        private readonly IApplicationInformation _applicationInformation;

        public WebClientFactory(IProxyProvider proxyProvider, IApplicationInformation applicationInformation)
        {
            _proxyProvider = proxyProvider;
            _applicationInformation = applicationInformation;
        }

        public WebClient GetClient()
        {
            return new WebClient(GetConfig());
        }

        public WebClient GetClient(WebClientConfig config)
        {
            return new WebClient(AddDefaultHeaders(config));
        }
        
        public WebClient GetClient(string baseUrl)
        {
            return new WebClient(baseUrl, GetConfig());
        }

        public WebClient GetClient(string baseUrl, WebClientConfig config)
        {
            return new WebClient(baseUrl, AddDefaultHeaders(config));
        }
        
        private WebClientConfig GetConfig()
        {
            return AddDefaultHeaders( new WebClientConfig
            {
                Proxy = _proxyProvider.GetHttpProxy()
            });
        }

        /// <summary>
        /// Changes and returns the same config object, so a caller's config is altered as well.
        /// Headers already present, including a User-Agent the caller set, are left as they are.
        /// </summary>
        private WebClientConfig AddDefaultHeaders(WebClientConfig config)
        {
            if (config.DefaultHeaders == null)
            {
                config.DefaultHeaders = new System.Net.Http.HttpClient().DefaultRequestHeaders;
            }
            
            if (config.DefaultHeaders.UserAgent.Count == 0)
            {
                // Example: version 1.2.0 gives the agent "ElvaRiaLocalCache/1.2.0".
                config.DefaultHeaders.UserAgent.ParseAdd("ElvaRiaLocalCache/" + _applicationInformation.Version);
            }

            return config;
        }
    }
}
