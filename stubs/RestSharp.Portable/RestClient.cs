// Stand-in for the RestSharp.Portable.HttpClient package (not served): RestClient(baseUrl) with a settable Proxy,
// doing the real work over System.Net.Http.HttpClient (an HttpClientHandler that uses the proxy when one is set).
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace RestSharp.Portable.HttpClient
{
    public class RestClient : IRestClient
    {
        private readonly object _lock = new object();
        private System.Net.Http.HttpClient _client;

        public RestClient(string baseUrl)
        {
            BaseUrl = new Uri(baseUrl.TrimEnd('/') + "/");
        }

        public Uri BaseUrl { get; }

        public IWebProxy Proxy { get; set; }

        public async Task<IRestResponse> Execute(IRestRequest request)
        {
            var uri = new Uri(BaseUrl, (request.Resource ?? "").TrimStart('/'));
            using (var message = new HttpRequestMessage(request.Method == Method.POST ? HttpMethod.Post : HttpMethod.Get, uri))
            {
                foreach (var header in request.Headers)
                    message.Headers.TryAddWithoutValidation(header.Key, header.Value);
                if (request.Body != null)
                    message.Content = new StringContent(JsonConvert.SerializeObject(request.Body), Encoding.UTF8, "application/json");
                using (var response = await GetClient().SendAsync(message).ConfigureAwait(false))
                {
                    return new RestResponse
                    {
                        StatusCode = response.StatusCode,
                        Content = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait(false)
                    };
                }
            }
        }

        private System.Net.Http.HttpClient GetClient()
        {
            lock (_lock)
            {
                if (_client == null)
                    _client = new System.Net.Http.HttpClient(new HttpClientHandler { Proxy = Proxy, UseProxy = Proxy != null });
                return _client;
            }
        }

        public void Dispose()
        {
            lock (_lock)
            {
                _client?.Dispose();
                _client = null;
            }
        }
    }
}
