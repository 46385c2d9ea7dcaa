using System;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace ElvaRia.LocalCache.Common.Http
{
    /// <summary>
    /// HttpClient with the config's headers and proxy. Resources are relative to the base URL, or
    /// absolute. A body that is HttpContent is sent as it is, any other body as JSON.
    /// </summary>
    public class WebClient : IDisposable
    {
        private readonly HttpClient _httpClient;

        public WebClient(WebClientConfig config) : this(null, config)
        {
        }

        public WebClient(string baseUrl, WebClientConfig config)
        {
            var handler = new HttpClientHandler { Proxy = config.Proxy, UseProxy = config.Proxy != null };
            _httpClient = new HttpClient(handler);
            if (!string.IsNullOrWhiteSpace(baseUrl))
                _httpClient.BaseAddress = new Uri(baseUrl.EndsWith("/") ? baseUrl : baseUrl + "/");
            if (config.DefaultHeaders != null)
            {
                foreach (var header in config.DefaultHeaders)
                    _httpClient.DefaultRequestHeaders.TryAddWithoutValidation(header.Key, header.Value);
            }
        }

        public async Task<WebResponse> ExecuteAsync(WebClientRequest request, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (var response = await _httpClient.SendAsync(CreateMessage(request), cancellationToken).ConfigureAwait(false))
            {
                return new WebResponse
                {
                    StatusCode = response.StatusCode,
                    Content = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false)
                };
            }
        }

        /// <summary>
        /// Data is the JSON content as T for a success status, else default(T).
        /// </summary>
        public async Task<WebResponse<T>> ExecuteAsync<T>(WebClientRequest request, CancellationToken cancellationToken = default(CancellationToken))
        {
            var response = new WebResponse<T>(await ExecuteAsync(request, cancellationToken).ConfigureAwait(false));
            if ((int)response.StatusCode >= 200 && (int)response.StatusCode < 300 && !string.IsNullOrWhiteSpace(response.Content))
                response.Data = JsonConvert.DeserializeObject<T>(response.Content);
            return response;
        }

        /// <summary>
        /// GET that returns once the headers are read, so the content can be streamed; the caller
        /// disposes the response.
        /// </summary>
        public Task<HttpResponseMessage> GetStreamedAsync(string resource, CancellationToken cancellationToken = default(CancellationToken))
        {
            return _httpClient.GetAsync(resource, HttpCompletionOption.ResponseHeadersRead, cancellationToken);
        }

        public void Dispose()
        {
            _httpClient.Dispose();
        }

        private static HttpRequestMessage CreateMessage(WebClientRequest request)
        {
            var message = new HttpRequestMessage(request.Method ?? HttpMethod.Get, request.Resource ?? "");
            foreach (var header in request.Headers)
                message.Headers.TryAddWithoutValidation(header.Key, header.Value);
            if (request.Body is HttpContent content)
                message.Content = content;
            else if (request.Body != null)
                message.Content = new StringContent(JsonConvert.SerializeObject(request.Body), Encoding.UTF8, "application/json");
            return message;
        }
    }
}
