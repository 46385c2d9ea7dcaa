/*
 * Wraps a RestSharp client bound to one endpoint and exposes the IMediaStoreApiClient operations:
 * purchase transactions, download flags, archived purchases, term-update packages and assets, and
 * video asset details. Each explicit interface member forwards to a private helper. The helper
 * builds a RestRequest, fills its URL segments, runs it synchronously and returns either the
 * deserialized Data or a status check. The four list-returning helpers write a shared
 * connection-error flag under _locker, and IsConnectionError reads it. The class is also an
 * IServiceProvider over a ServiceContainer chained to the parent provider, and disposing releases
 * that container.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Net;
using RestSharp;

namespace ElvaRia.Library.Api.Client.Controllers
{
    internal class MediaStoreApiClient : IDisposable, IServiceProvider, IMediaStoreApiClient
    {
        /// <summary>
        /// Sent as the x-termupdate-access-token header on the three term-update requests only; the
        /// purchase, archive and download requests carry no header.
        /// </summary>
        private const string AUTHENTICATION_TOKEN = "YOUR_TERMUPDATE_ACCESS_TOKEN";

        /// <summary>
        /// Set after the first Dispose pass, so later calls from Dispose or the finalizer do
        /// nothing.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Child container created over the constructor's parent provider; lookups it cannot
        /// satisfy go on to the parent.
        /// </summary>
        private ServiceContainer services;

        #region Client registration

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposing argument is not consulted, so the explicit call and the finalizer both
        /// dispose the container. Any exception is swallowed, so the object is still marked
        /// disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch { } //It is not always able to cleanup the service, so we need to catch all exceptions. 

                disposed = true;
            }
        }

        /// <summary>
        /// Returns null rather than throwing when there is no container.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            return services != null ? services.GetService(serviceType) : null;
        }

        IEnumerable<MediaStorePurchaseTransaction> IMediaStoreApiClient.GetPurchaseTransactions(string customerId, string startTime, string endTime)
        {
            return GetPurchaseTransactions(customerId, startTime, endTime);
        }

        bool IMediaStoreApiClient.IgnoreDownload(string transactionId, string ignoreValue)
        {
            return IgnoreDownloadById(transactionId, ignoreValue);
        }

        bool IMediaStoreApiClient.CommitDownload(string transactionId, string downloadValue)
        {
            return CommitDownloadById(transactionId, downloadValue);
        }

        /// <summary>
        /// Reads under the same lock the helpers use to write the flag. It is false until a list
        /// request has set it.
        /// </summary>
        bool IMediaStoreApiClient.IsConnectionError()
        {
            lock (_locker)
            {
                return _connectionError;
            }
        }

        IEnumerable<PurchaseTransactionInfo> IMediaStoreApiClient.GetArchivedPurchaseTransactions(string customerId)
        {
            return GetArchivedPurchaseTransactionsByCustomerId(customerId);
        }

        
        List<TermUpdatePackage> IMediaStoreApiClient.GetTermUpdatePackages(string customerId, bool archived, string region, string licenseKey)
        {
            return GetTermUpdatePackagesByCustomerId(customerId, archived, region, licenseKey);
        }

        List<TermUpdateAsset> IMediaStoreApiClient.GetTermUpdateAssets(string customerId, string packageId, bool archived)
        {
            return GetTermUpdateAssetsByPackageId(customerId, packageId, archived);
        }

        VideoAsset IMediaStoreApiClient.GetVideoAssetDetails(string trackingCode)
        {
            return GetVideoAssetDetailsByTrackingCode(trackingCode);
        }

        #endregion

        #region Constructors

        /// <summary>
        /// The single RestClient and lock object are reused by every request, and each relative
        /// Resource is resolved against endpoint.
        /// </summary>
        public MediaStoreApiClient(IServiceProvider parentProvider, string endpoint)
        {
            services = new ServiceContainer(parentProvider);

            //Create RestSharp API client
            _client = new RestClient(endpoint);

            _locker = new object();
        }

        ~MediaStoreApiClient()
        {
            Dispose(false);
        }

        #endregion

        #region Private Fields

        private readonly RestClient _client;

        /// <summary>
        /// True after a list request ended with a transport error; false after an OK response from
        /// one.
        /// </summary>
        private bool _connectionError;

        private object _locker;

        #endregion

        #region Helpers

        /// <summary>
        /// Only non-empty time values are substituted. For example, a customerId of 42 fills
        /// Customers/42/PurchaseTransactionsWithStatus with the since and till values.
        /// </summary>
        private IEnumerable<MediaStorePurchaseTransaction> GetPurchaseTransactions(string customerId, string startTime, string endTime)
        {
            RestRequest request = new RestRequest(Method.GET) { Resource = "Customers/{customerId}/PurchaseTransactionsWithStatus?since={startTime}&till={endTime}" };

            request.AddUrlSegment("customerId", customerId);

            if (!string.IsNullOrEmpty(startTime))
            {
                request.AddUrlSegment("startTime", startTime);
            }

            if (!string.IsNullOrEmpty(endTime))
            {
                request.AddUrlSegment("endTime", endTime);
            }

            // Blocks until the response arrives and deserializes the body into the requested list
            // type.
            IRestResponse<List<MediaStorePurchaseTransaction>> response = _client.Execute<List<MediaStorePurchaseTransaction>>(request);

            // OK clears the flag, and an ErrorException or ErrorMessage sets it. Any other status
            // without a transport error, such as a plain 404, leaves the flag unchanged. Data is
            // returned whatever the status.
            if (response.StatusCode == HttpStatusCode.OK)
            {
                lock (_locker)
                {
                    _connectionError = false;
                }
            }
            else if (response.ErrorException != null || !string.IsNullOrEmpty(response.ErrorMessage))
            {
                lock (_locker)
                {
                    _connectionError = true;
                }
            }

            return response.Data;
        }

        /// <summary>
        /// Success means exactly HTTP 200. Every other outcome returns false, and the
        /// connection-error flag is never touched here.
        /// </summary>
        private bool IgnoreDownloadById(string transactionId, string ignoreValue)
        {
            RestRequest request = new RestRequest(Method.PUT) { Resource = "/Transactions/{transactionId}/IgnoreDownload?value={ignoreValue}" };

            request.AddUrlSegment("transactionId", transactionId);
            request.AddUrlSegment("ignoreValue", ignoreValue);

            IRestResponse response = _client.Execute(request);

            return response.StatusCode == HttpStatusCode.OK;
        }

        /// <summary>
        /// Same pattern as IgnoreDownloadById but against the Download resource; downloadValue is
        /// placed in the query as given.
        /// </summary>
        private bool CommitDownloadById(string transactionId, string downloadValue)
        {
            RestRequest request = new RestRequest(Method.PUT) { Resource = "/Transactions/{transactionId}/Download?value={downloadValue}" };

            request.AddUrlSegment("transactionId", transactionId);
            request.AddUrlSegment("downloadValue", downloadValue);

            IRestResponse response = _client.Execute(request);

            return response.StatusCode == HttpStatusCode.OK;
        }

        /// <summary>
        /// Passes the resource through the constructor instead of the Resource property, and
        /// updates the connection-error flag the same way as the other list helpers.
        /// </summary>
        private IEnumerable<PurchaseTransactionInfo> GetArchivedPurchaseTransactionsByCustomerId(string customerId)
        {
            RestRequest request = new RestRequest("customers/{customerId}/archive-purchase", Method.GET);
            request.AddUrlSegment("customerId", customerId);
            
            IRestResponse<List<PurchaseTransactionInfo>> response = _client.Execute<List<PurchaseTransactionInfo>>(request);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                lock (_locker)
                {
                    _connectionError = false;
                }
            }
            else if (response.ErrorException != null || !string.IsNullOrEmpty(response.ErrorMessage))
            {
                lock (_locker)
                {
                    _connectionError = true;
                }
            }

            return response.Data;
        }

        private List<TermUpdatePackage> GetTermUpdatePackagesByCustomerId(string customerId, bool archived, string region, string licenseKey)
        {
            RestRequest request = new RestRequest(Method.GET) { Resource = "term-updates/customers/{customerId}/packages?archive={archived}&region={region}&licenseKey={licenseKey}" };

            request.AddUrlSegment("customerId", customerId);
            // bool.ToString gives "True" or "False" with a capital initial, so those are the
            // literal archive values sent.
            request.AddUrlSegment("archived", archived.ToString());
            // Region and licenseKey are substituted only when non-empty; customerId and archived
            // are always set.
            if (!string.IsNullOrEmpty(region))
            {
                request.AddUrlSegment("region", region);
            }
            
            
            if (!string.IsNullOrEmpty(licenseKey))
            {
                 request.AddUrlSegment("licenseKey", licenseKey);
            }

            request.AddHeader("x-termupdate-access-token", AUTHENTICATION_TOKEN);

            IRestResponse<List<TermUpdatePackage>> response = _client.Execute<List<TermUpdatePackage>>(request);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                lock (_locker)
                {
                    _connectionError = false;
                }
            }
            else if (response.ErrorException != null || !string.IsNullOrEmpty(response.ErrorMessage))
            {
                lock (_locker)
                {
                    _connectionError = true;
                }
            }

            return response.Data;
        }

        /// <summary>
        /// All three segments are always set, and the request carries the term-update access
        /// header.
        /// </summary>
        private List<TermUpdateAsset> GetTermUpdateAssetsByPackageId(string customerId, string packageId, bool archived)
        {
            RestRequest request = new RestRequest(Method.GET) { Resource = "term-updates/customers/{customerId}/packages/{packageId}/assets?archive={archived}" };

            request.AddUrlSegment("customerId", customerId);
            request.AddUrlSegment("packageId", packageId);
            request.AddUrlSegment("archived", archived.ToString());

            request.AddHeader("x-termupdate-access-token", AUTHENTICATION_TOKEN);

            IRestResponse<List<TermUpdateAsset>> response = _client.Execute<List<TermUpdateAsset>>(request);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                lock (_locker)
                {
                    _connectionError = false;
                }
            }
            else if (response.ErrorException != null || !string.IsNullOrEmpty(response.ErrorMessage))
            {
                lock (_locker)
                {
                    _connectionError = true;
                }
            }

            return response.Data;
        }

        /// <summary>
        /// Does not update the connection-error flag, so a failed video lookup never changes
        /// IsConnectionError.
        /// </summary>
        private VideoAsset GetVideoAssetDetailsByTrackingCode(string trackingCode)
        {
            RestRequest request = new RestRequest("term-updates/videos/{trackingCode}", Method.GET);

            request.AddUrlSegment("trackingCode", trackingCode);

            request.AddHeader("x-termupdate-access-token", AUTHENTICATION_TOKEN);

            IRestResponse<VideoAsset> response = _client.Execute<VideoAsset>(request);

            return response.Data;
        }

        #endregion
    }
}
