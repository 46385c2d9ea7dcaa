/*
 * Fetches video metadata for a tracking code from a GET endpoint and exposes it as
 * IWebplayerApiClient, sending a fixed token in a custom header. Tracking codes that got a 4xx
 * answer are remembered in a per-instance set, and later lookups for them return null without a
 * request. Other statuses are not remembered, and their deserialized data, possibly null, is
 * returned. Service lookups and disposal go through a ServiceContainer chained to the parent
 * provider.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Utilities;
using RestSharp;

namespace ElvaRia.Library.Api.Client.Controllers
{
    internal class WebplayerApiServiceProxyClient : IDisposable, IServiceProvider, IWebplayerApiClient
    {
        private bool disposed;

        private readonly RestClient _client;

        private ServiceContainer services;

        private const string AUTHENTICATION_TOKEN = "YOUR_WEBPLAYER_AUTH_TOKEN";

        /// <summary>
        /// Holds tracking codes that got a 400 to 499 answer. Entries are never removed, so a code
        /// stays skipped for the life of this instance. Matching uses the default string comparer,
        /// so it is exact and case-sensitive.
        /// </summary>
        private HashSet<string> _blackList;

        #region Dispose

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IWebplayerApiClient Members

        Video IWebplayerApiClient.GetVideoMetadataByTrackingCode(string trackingCode)
        {
            var retValue = GetByTrackingCode(trackingCode);

            return retValue;
        }

        #endregion

        #region Constructor

        public WebplayerApiServiceProxyClient(IServiceProvider parentProvider, string endpoint)
        {
            services = new ServiceContainer(parentProvider);
            _client = new RestClient(endpoint);
            _client.UserAgent = ApiUtilities.GetUserAgent();
            _blackList = new HashSet<string>();
        }

        ~WebplayerApiServiceProxyClient()
        {
            Dispose(false);
        }

        #endregion

        #region Get By TrackingCode

        private Video GetByTrackingCode(string trackingCode)
        {
            // For example, after "abc" once got a 404, every later call with "abc" returns null
            // here with no network call.
            if (_blackList.Contains(trackingCode))
            {
                return null;
            }

            var request = new RestRequest("videos/{trackingCode}", Method.GET);
            request.AddUrlSegment("trackingCode", trackingCode);
            request.AddHeader("x-webplayer-auth-token", AUTHENTICATION_TOKEN);

            // Execute the request and specify the record type in the generic parameter
            var response = _client.Execute<Video>(request);

            int responseCode = (int)response.StatusCode;
            // A 401, 403 or 404 adds the code to the set. A 500 does not, so that code is retried
            // on the next call.
            if ((responseCode >= 400) && (responseCode < 500))
            {
                _blackList.Add(trackingCode);
                return null;
            }

            // Reached on success and for statuses outside 400 to 499. Data is null when the body
            // could not be deserialized as a Video.
            return response.Data;
        }
    }
}
#endregion
