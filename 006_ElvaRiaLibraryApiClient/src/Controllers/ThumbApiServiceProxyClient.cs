/*
 * Looks up a cover-image URL for a tracking code by issuing a GET and reading the address the
 * response finally came from, exposed as IThumbApiClient. It returns null when there is no
 * response address, when the service's own route answered with a status of 400 or above, or when
 * the final address contains "placeholder". Service lookups and disposal go through a
 * ServiceContainer chained to the parent provider.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Library.Api.Client.Utilities;
using RestSharp;

namespace ElvaRia.Library.Api.Client.Controllers
{
    internal class ThumbApiServiceProxyClient : IDisposable, IServiceProvider, IThumbApiClient
    {
        private bool disposed;

        private readonly RestClient _client;

        private ServiceContainer services;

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

        #region IThumbApiClient Members

        string IThumbApiClient.GetUrlByTrackingCode(string trackingCode)
        {
            var retValue = GetByTrackingCode(trackingCode);

            return retValue;
        }

        #endregion

        #region Constructor

        public ThumbApiServiceProxyClient(IServiceProvider parentProvider, string endpoint)
        {
            services = new ServiceContainer(parentProvider);
            _client = new RestClient(endpoint);
            _client.UserAgent = ApiUtilities.GetUserAgent();
        }

        ~ThumbApiServiceProxyClient()
        {
            Dispose(false);
        }

        #endregion

        #region Get by TrackingCode

        private string GetByTrackingCode(string trackingCode)
        {
            // The tracking code is filled into the query; for example, "abc" gives
            // coverImages?trackingCode=abc.
            var request = new RestRequest(Method.GET) { Resource = "coverImages?trackingCode={trackingCode}" };
            request.AddUrlSegment("trackingCode", trackingCode);
            string imageUrl = null;

            // Only the response address is used. ResponseUri differs from the built request URI
            // when a redirect was followed.
            var response = _client.Execute(request);
            // An error answered by the service itself, not after a redirect, names no image.
            if (response.ResponseUri == null || ((int)response.StatusCode >= 400 && response.ResponseUri.AbsolutePath == _client.BuildUri(request).AbsolutePath))
            {
                // For example, a 404 at the coverImages path returns null here. A 404 from a
                // different path reached by redirect passes this check, and its address is
                // returned.
                return null;
            }
            imageUrl = response.ResponseUri.AbsoluteUri;

            // The match is a case-sensitive substring test on the whole URL, so any address
            // containing "placeholder" anywhere in host or path is dropped.
            if (!string.IsNullOrEmpty(imageUrl) && imageUrl.Contains("placeholder"))
            {
                imageUrl = null;
            }

            return imageUrl;
        }

        #endregion
    }
}
