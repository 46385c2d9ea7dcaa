/*
 * Looks up an online video link for a customer and tracking code on a REST API. It authenticates
 * with a fixed x-api-auth-token header rather than a bearer token. The explicit interface method
 * forwards to a private worker, and disposal releases only the service container.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Library.Api.Client.Interfaces;
using RestSharp;
using ElvaRia.Library.Api.Client.Utilities;
using Newtonsoft.Json;
using ElvaRia.Library.Api.Client.Models;

namespace ElvaRia.Library.Api.Client.Controllers
{
    /// <summary>
    /// A proxy used to communicate with online platform api server.
    /// </summary>
    internal class OnlineApiServiceProxyClient : IDisposable, IServiceProvider, IOnlineApiClient
    {
        private bool disposed = false;
        ServiceContainer services;
        private readonly RestClient _client;

        public OnlineApiServiceProxyClient(IServiceProvider parentProvider, string endpoint)
        {
            services = new ServiceContainer(parentProvider);

            // No authenticator is attached; the header added per request carries the
            // authentication.
            _client = new RestClient(endpoint);
            _client.UserAgent = ApiUtilities.GetUserAgent();
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// dispose
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try { this.services.Dispose(); }
                catch { }

                this.disposed = true;
            }
        }

        /// <summary>
        /// Destroyer
        /// </summary>
        ~OnlineApiServiceProxyClient()
        {
            this.Dispose(false);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        OnlineLink IOnlineApiClient.GetOnlineLinkByTrackingCode(string customerGuid, string trackingCode)
        {
            return GetByTrackingCode(customerGuid, trackingCode);
        }

        /// <summary>
        /// Sent as the x-api-auth-token header on every lookup.
        /// </summary>
        private const string AUTHENTICATION_TOKEN = "YOUR_API_AUTH_TOKEN";

        /// <summary>
        /// Return the online video url by tracking code
        /// </summary>
        /// <param name="customerGuid"></param>
        /// <param name="trackingCode"></param>
        /// <returns></returns>
        private OnlineLink GetByTrackingCode(string customerGuid, string trackingCode)
        {
            // customerGuid and trackingCode fill the path placeholders. For example, abc and T1
            // give v1/admin/customers/abc/video/T1.
            var request = new RestRequest("v1/admin/customers/{customerGuid}/video/{trackingCode}", Method.GET);
            request.AddUrlSegment("customerGuid", customerGuid);
            request.AddUrlSegment("trackingCode", trackingCode);
            request.AddHeader("x-api-auth-token", AUTHENTICATION_TOKEN);

            // The typed Execute result is not what gets returned. The raw Content is deserialized
            // again with Json.NET, and the HTTP status is never examined, so whatever body the
            // server sends is mapped onto OnlineLink.
            IRestResponse<OnlineLink> response = _client.Execute<OnlineLink>(request);
            
            var result = JsonConvert.DeserializeObject<OnlineLink>(response.Content);

            return result;
        }
    }
}
