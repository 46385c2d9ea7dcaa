using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching.Exceptions.Provider;
using ElvaRia.LocalCache.Caching.IO;
using ElvaRia.LocalCache.Caching.Utils;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Proxy;

namespace ElvaRia.LocalCache.Caching.Providers
{
    /// <summary>
    /// Fetches http and https files through the web client factory (so the configured proxy applies);
    /// the content is read through the bandwidth throttler.
    /// </summary>
    public class HttpCacheProvider : ICacheProvider
    {
        private readonly IWebClientFactory _webClientFactory;
        private readonly IProxyProvider _proxyProvider;
        private readonly IThrottler _throttler;

        public HttpCacheProvider(IWebClientFactory webClientFactory, IProxyProvider proxyProvider, IThrottler throttler)
        {
            _webClientFactory = webClientFactory;
            _proxyProvider = proxyProvider;
            _throttler = throttler;
        }

        public bool CanProvide(string request)
        {
            return Uri.TryCreate(request, UriKind.Absolute, out var uri) &&
                   (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
        }

        public Task<ProviderStream> Get(string request, CancellationToken cancellationToken)
        {
            return Get(request, 0, null, cancellationToken);
        }

        public async Task<ProviderStream> Get(string request, long offset, long? length, CancellationToken cancellationToken)
        {
            WebClient client;
            if (offset == 0 && length == null)
            {
                client = _webClientFactory.GetClient();
            }
            else
            {
                var config = new WebClientConfig
                {
                    Proxy = _proxyProvider.GetHttpProxy(),
                    DefaultHeaders = new HttpClient().DefaultRequestHeaders
                };
                config.DefaultHeaders.Range = new RangeHeaderValue(offset, length == null ? null : offset + length.Value - 1);
                client = _webClientFactory.GetClient(config);
            }

            var response = await client.GetStreamedAsync(request, cancellationToken).ConfigureAwait(false);
            if (!response.IsSuccessStatusCode)
            {
                var status = response.StatusCode;
                response.Dispose();
                client.Dispose();
                throw new ProviderStreamHttpException(status, $"Provider answered {(int)status} {status} for {request}");
            }

            return new ProviderStream(response, await response.Content.ReadAsStreamAsync().ConfigureAwait(false), _throttler, client);
        }
    }
}
