/*
 * Wraps one RestSharp.Portable client bound to a fixed endpoint, with the proxy taken from the
 * provider once at construction. Derived clients build requests through CreateRequest and run them
 * through one of three helpers. The helpers differ only in how a non-200 reply is handled:
 * throwing, returning default, or handing back the raw status and content. Dispose releases the
 * shared client.
 */
using System;
using System.Net;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Proxy;
using Newtonsoft.Json;
using RestSharp.Portable;
using RestSharp.Portable.HttpClient;

namespace ElvaRia.LocalCache.ApiClient.Primitives
{
    public abstract class BaseApiClient : IDisposable
    {
        private readonly IRestClient _restClient;

        protected BaseApiClient(string endpoint, IProxyProvider proxyProvider)
        {
            // The proxy provider must be non-null. Its proxy is read once and applies to every
            // request sent through this client.
            _restClient = new RestClient(endpoint) { Proxy = proxyProvider.GetHttpProxy() };
        }

        protected IRestRequest CreateRequest(string resource,
            Method method = Method.GET, string authToken = null)
        {
            IRestRequest request = new RestRequest()
            {
                Method = method,
                Resource = resource
            };

            // A null, empty or whitespace token adds no header. Otherwise a token "xyz" becomes
            // the header value "Bearer xyz".
            if (!string.IsNullOrWhiteSpace(authToken))
            {
                request.AddHeader("Authorization", $"Bearer {authToken}");
            }
            return request;
        }

        protected async Task<bool> ExecuteTaskAsync(IRestRequest request)
        {
            var response = await GetClient().Execute(request).ConfigureAwait(false);
            // Only status 200 counts as success, so codes such as 201 or 204 take the throw path.
            if (response != null && response.StatusCode == HttpStatusCode.OK)
            {
                return true;
            }
            // The exception message is the response body, or null when no response came back.
            throw new Exception(response?.Content);
        }

        protected async Task<T> ExecuteTaskAsync<T>(IRestRequest request)
        {
            var response = await GetClient().Execute(request).ConfigureAwait(false);
            if (response != null && response.StatusCode == HttpStatusCode.OK)
            {
                // Json.NET maps the response body onto T.
                return JsonConvert.DeserializeObject<T>(response.Content);
            }
            // This is null for reference types, so callers must check the result instead of
            // catching an exception.
            return default(T);
        }

        protected async Task<(HttpStatusCode code, string content)> ExecuteRawAsync(
            IRestRequest request)
        {
            var response = await GetClient().Execute(request).ConfigureAwait(false);
            // No status check is made here, so the caller decides what counts as success.
            return (response.StatusCode, response.Content);
        }

        private IRestClient GetClient() => _restClient;

        public void Dispose()
        {
            _restClient.Dispose();
        }
    }
}
