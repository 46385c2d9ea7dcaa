/*
 * Talks to a REST service through a single RestSharp client and exposes it as
 * IOnlineCommonService. Each explicit interface member forwards to a private method that builds
 * one request, runs it synchronously and maps the response. The purchase and push-to transaction
 * fetches record transport failures in a flag shared under a lock, and IsConnectionError reads
 * that flag back. Master-video lookups return the data together with the HTTP status, subtitle and
 * resource lookups give null on any status other than 200, and delete, notify and install logging
 * report true only for 200. Service lookups and disposal go through a ServiceContainer chained to
 * the parent provider passed to the constructor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using Newtonsoft.Json.Linq;
using System.Net;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Utilities;
using RestSharp;
using Newtonsoft.Json;
using System.Globalization;

namespace ElvaRia.Library.Api.Client.Controllers
{
    internal class OnlineCommonServiceProxyClient : IDisposable, IServiceProvider, IOnlineCommonService
    {
        /// <summary>
        /// Set by the first Dispose call, so later calls, including the one from the finalizer,
        /// skip disposing the container again.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Built once from the constructor's endpoint, and every resource path below is resolved
        /// relative to it.
        /// </summary>
        private readonly RestClient _client;

        /// <summary>
        /// Answers GetService from its own registrations first, then from the parent provider given
        /// to the constructor.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// Sent as a custom header only by the install-logging request; the other calls send either
        /// no credentials or a bearer token supplied by the caller.
        /// </summary>
        private const string AUTHENTICATION_TOKEN = "YOUR_INTERNAL_API_AUTH_KEY";

        /// <summary>
        /// Becomes true after a purchase or push-to fetch that failed with an exception or error
        /// message, and false after one that returned 200. A non-200 reply carrying neither leaves
        /// it as it was.
        /// </summary>
        private bool _connectionError;

        /// <summary>
        /// Guards _connectionError across threads. The constructor assigns it before any method can
        /// lock on it, because locking on null throws.
        /// </summary>
        private object _locker = null;

        private HashSet<int> _legacyExchangeVideoBlackList;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs from both Dispose and the finalizer and disposes the container on either path. Any
        /// exception from the container is discarded, so disposal itself does not throw.
        /// </summary>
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

        /// <summary>
        /// Returns null instead of throwing when no container is held.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IOnlineCommonService Members

        IEnumerable<OnlineCommonTransaction> IOnlineCommonService.GetPurchaseTransactions(string customerId, string productName, long startTimeTick)
        {
            var retval = GetPurchaseTransactions(customerId, productName, startTimeTick);

            return retval;
        }

        /// <summary>
        /// The ids are joined into one comma-separated string for a single DELETE. A null or empty
        /// list joins to null, so no request is sent and false is returned.
        /// </summary>
        bool IOnlineCommonService.DeleteTransactions(List<string> transactionIdList)
        {
            var ret = false;
            var transactionIds = ParseTransactionIds(transactionIdList);
            if (!string.IsNullOrEmpty(transactionIds))
            {
                ret = DeleteTransactionByIds(transactionIds);
            }
            return ret;
        }

        /// <summary>
        /// The enum is passed on as its underlying int, which becomes the Status field of the
        /// posted body.
        /// </summary>
        bool IOnlineCommonService.NotifyPusher(List<string> transactionIdList, PushToAction actionType, bool sendEmail)
        {
            return NotifyPusherByTransactionIds(transactionIdList, (int)actionType, sendEmail);
        }

        bool IOnlineCommonService.LogInstall(SoftwareInstall installationInfo)
        {
            return LogInstallationInfo(installationInfo);
        }

        /// <summary>
        /// Reading under the same lock as the writers gives the value left by the latest completed
        /// fetch on any thread.
        /// </summary>
        bool IOnlineCommonService.IsConnectionError()
        {
            var ret = false;
            lock (_locker)
            {
                ret = _connectionError;
            }
            return ret;
        }

        List<OnlinePushToTransaction> IOnlineCommonService.GetPushToTransactions(string customerId, string productName, long startTimeTick)
        {
            return GetPushToTransactionData(customerId, productName, startTimeTick);
        }

        MasterObject<MasterVideo> IOnlineCommonService.GetMasterVideo(ulong masterId, string userName)
        {
            return GetMasterVideoById(masterId, userName);
        }

        MasterObject<MasterVideo> IOnlineCommonService.GetMasterLegacyExchangeVideo(int legacyExchangeId, string userName, string countryCode)
        {
            return GetMasterVideoByExchangeId(legacyExchangeId, userName, countryCode);
        }

        List<Subtitle> IOnlineCommonService.GetSubtitles(ulong masterId, string userName)
        {
            return GetSubtitlesByMasterId(masterId, userName);
        }

        List<Resource> IOnlineCommonService.GetResources(ulong masterId, string userName)
        {
            return GetResourcesByMasterId(masterId, userName);

        }

        MasterObject<MasterVideo> IOnlineCommonService.GetMasterVideoByTrackingCode(string authToken, string trackingCode)
        {
            return GetMasterExchangeVideoByTrackingCode(authToken, trackingCode);
        }

        HttpStatusCode IOnlineCommonService.AddNewExchangeVideo(string authToken, LSMasterVideo exchangeVideo)
        {
            return AddExchangeVideoToMaster(authToken, exchangeVideo);
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Creates the lock here, before any call can reach IsConnectionError or a transaction
        /// fetch. The user agent is set once and sent with every request.
        /// </summary>
        public OnlineCommonServiceProxyClient(IServiceProvider parentProvider, string endpoint)
        {
            services = new ServiceContainer(parentProvider);
            _client = new RestClient(endpoint);
            _client.UserAgent = ApiUtilities.GetUserAgent();

            _locker = new object();
            _legacyExchangeVideoBlackList = new HashSet<int>();
        }

        ~OnlineCommonServiceProxyClient()
        {
            Dispose(false);
        }

        #endregion

        private IEnumerable<OnlineCommonTransaction> GetPurchaseTransactions(string customerId, string productName, long startTimeTick)
        {
            // AddUrlSegment fills every named placeholder, including those in the query part. For
            // example, customer 42, product Reader and ticks 100 give
            // v2/customers/42/notifications?productName=Reader&ticks=100.
            var request = new RestRequest(Method.GET) { Resource = "v2/customers/{customerId}/notifications?productName={productName}&ticks={startTimeTick}" };

            request.AddUrlSegment("customerId", customerId);
            request.AddUrlSegment("productName", productName);
            request.AddUrlSegment("startTimeTick", startTimeTick.ToString());

            // The JSON body is deserialized into the list, and Data stays null when nothing could
            // be deserialized.
            var response = _client.Execute<List<OnlineCommonTransaction>>(request);

            // Only a 200 clears the flag and only a reported error sets it, so IsConnectionError
            // reflects the most recent fetch with one of these outcomes.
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

            // Data is returned whatever the status, so callers get whatever was deserialized,
            // possibly null, rather than an exception.
            return response.Data;
        }

        #region Get Purchase Transactions

        private bool DeleteTransactionByIds(string transactionIds)
        {
            bool result = false;

            // The joined id string goes into the query; for example, ["a","b"] gives
            // v2/notifications?ids=a,b.
            RestRequest request = new RestRequest(Method.DELETE) { Resource = "v2/notifications?ids={transactionIds}" };
            request.AddUrlSegment("transactionIds", transactionIds);

            var response = _client.Execute(request);
            // Only exactly 200 counts as success, so a 204 or any other 2xx status yields false.
            result = response.StatusCode == HttpStatusCode.OK;

            return result;
        }

        #endregion

        #region Notify Pusher

        private bool NotifyPusherByTransactionIds(List<string> transactionIds, int actionType, bool sendEmail)
        {
            bool result = false;

            RestRequest request = new RestRequest("v2/notifications/notify", Method.POST);
            request.RequestFormat = DataFormat.Json;
            // The id list is sent as given, without the comma joining used for deletion.
            NotificationData data = new NotificationData() { Ids = transactionIds, Status = actionType, SendEmail = sendEmail };
            request.AddBody(data);

            var response = _client.Execute(request);
            result = response.StatusCode == HttpStatusCode.OK;

            return result;
        }

        #endregion

        #region Parse Transaction Ids

        /// <summary>
        /// Joins the ids with commas and then trims trailing commas, so ["7","9"] gives "7,9". A
        /// null entry concatenates as empty, so ["7",null,"9"] gives "7,,9". ["7",""] gives "7"
        /// because TrimEnd removes every trailing comma. A null or empty list returns null.
        /// </summary>
        private string ParseTransactionIds(List<string> transactionIdList)
        {
            string retval = null;
            if ((transactionIdList != null) && (transactionIdList.Count > 0))
            {
                foreach (var id in transactionIdList)
                {
                    retval += id + ',';
                }
                if (retval != null)
                {
                    retval = retval.TrimEnd(',');
                }
            }

            return retval;
        }

        #endregion

        #region Log install event

        private bool LogInstallationInfo(SoftwareInstall installationInfo)
        {
            bool result = false;

            RestRequest request = new RestRequest("v1/software/log-install", Method.POST);
            request.RequestFormat = DataFormat.Json;
            // The constant key travels in this header, and the body is the install record
            // serialized as JSON.
            request.AddHeader("x-internal-api-auth-key", AUTHENTICATION_TOKEN);
            request.AddBody(installationInfo);

            var response = _client.Execute(request);
            result = response.StatusCode == HttpStatusCode.OK;

            return result;
        }

        #endregion

        #region Get push transaction
        private List<OnlinePushToTransaction> GetPushToTransactionData(string customerId, string productName, long startTimeTick)
        {
            // Uses the same request shape and connection-flag handling as GetPurchaseTransactions,
            // but targets the v3 route and deserializes into push-to records.
            var request = new RestRequest(Method.GET) { Resource = "v3/customers/{customerId}/notifications?productName={productName}&ticks={startTimeTick}" };

            request.AddUrlSegment("customerId", customerId);
            request.AddUrlSegment("productName", productName);
            request.AddUrlSegment("startTimeTick", startTimeTick.ToString());

            var response = _client.Execute<List<OnlinePushToTransaction>>(request);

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

        #endregion

        #region GetMasterVideo

        private MasterObject<MasterVideo> GetMasterVideoById(ulong masterId, string userName)
        {
            var request = new RestRequest(Method.GET) { Resource = "v3/master/{masterId}?username={userName}" };
            request.AddUrlSegment("masterId", masterId.ToString());
            request.AddUrlSegment("userName", userName);

            var response = _client.Execute<MasterVideo>(request);

            // Pairing Data with the status lets callers tell a missing video from a failed call.
            // Data is null whenever the body could not be deserialized as a MasterVideo.
            return new MasterObject<MasterVideo>() { Data = response.Data, ResultStatus = response.StatusCode };
        }

        #endregion

        #region Get master by tlh

        private MasterObject<MasterVideo> GetMasterVideoByExchangeId(int legacyExchangeId, string userName, string countryCode)
        {
            // The int id and the country code are placed into the path and query as given.
            var request = new RestRequest(Method.GET) { Resource = "v3/master/exchange/legacy/{legacyExchangeId}?username={userName}&countrycode={countryCode}" };
            request.AddUrlSegment("legacyExchangeId", legacyExchangeId.ToString());
            request.AddUrlSegment("userName", userName);
            request.AddUrlSegment("countryCode", countryCode);

            var response = _client.Execute<MasterVideo>(request);

            return new MasterObject<MasterVideo>() { Data = response.Data, ResultStatus = response.StatusCode };
        }

        #endregion

        #region Get subtitles
        private List<Subtitle> GetSubtitlesByMasterId(ulong masterId, string userName)
        {
            var request = new RestRequest(Method.GET) { Resource = "v3/master/{masterId}/subtitles?username={userName}&language={language}" };
            request.AddUrlSegment("masterId", masterId.ToString());
            request.AddUrlSegment("userName", userName);
            // The language comes from the calling thread's current culture, for example "en-US".
            // The same master can therefore return different subtitles on threads with different
            // cultures.
            request.AddUrlSegment("language", CultureInfo.CurrentCulture.ToString());

            var response = _client.Execute<List<Subtitle>>(request);

            // Any non-200 status yields null, which stays distinct from an empty list that a 200
            // reply may carry.
            if (response.StatusCode != HttpStatusCode.OK)
            {
                return null;
            }
            return response.Data;
        }

        #endregion

        #region Get resources
        private List<Resource> GetResourcesByMasterId(ulong masterId, string userName)
        {
            var request = new RestRequest(Method.GET) { Resource = "v3/master/{masterId}/resources?username={userName}" };
            request.AddUrlSegment("masterId", masterId.ToString());
            request.AddUrlSegment("userName", userName);

            var response = _client.Execute<List<Resource>>(request);

            // As with subtitles, any status other than 200 yields null.
            if (response.StatusCode != HttpStatusCode.OK)
            {
                return null;
            }
            return response.Data;
        }

        #endregion

        #region GetMasterVideo by trackCode

        private MasterObject<MasterVideo> GetMasterExchangeVideoByTrackingCode(string authToken, string trackingCode)
        {
            var request = new RestRequest(Method.GET) { Resource = "v3/master/exchange/videos?trackingCode={trackingCode}" };
            request.AddUrlSegment("trackingCode", trackingCode);
            // The caller's token is sent as a bearer Authorization header, and the internal key
            // constant is not used here.
            string authenToken = string.Format("Bearer {0}", authToken);
            request.AddHeader("Authorization", authenToken);

            var response = _client.Execute<MasterVideo>(request);

            return new MasterObject<MasterVideo>() { Data = response.Data, ResultStatus = response.StatusCode };
        }

        #endregion

        #region Exchange video API
        private HttpStatusCode AddExchangeVideoToMaster(string authToken, LSMasterVideo exchangeVideo)
        {
            var request = new RestRequest("v3/master/exchange/videos", Method.POST);
            request.RequestFormat = DataFormat.Json;
            string authenToken = string.Format("Bearer {0}", authToken);
            request.AddHeader("Authorization", authenToken);
            request.AddBody(exchangeVideo);

            var response = _client.Execute(request);

            // The raw status is returned for the caller to interpret, and the response body is not
            // read.
            return response.StatusCode;
        }
    }
}
#endregion
