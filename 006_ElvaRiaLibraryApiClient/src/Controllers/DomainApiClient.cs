/*
 * Wraps a REST endpoint that serves master categories, ratings, channels and exchange series, and
 * every call sends the caller's token as a Bearer header. Each public method forwards straight to
 * a private worker. The worker builds a RestSharp request, runs it on the shared client and turns
 * the HTTP status into a result object. The read calls return a filled result on 200, a
 * status-only result on 401 and null for any other status, while the add call always returns a
 * result carrying the status. The only thing released on disposal is a ServiceContainer chained to
 * the parent provider.
 */
using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Utilities;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Net;
using System.ServiceModel;

namespace ElvaRia.Library.Api.Client.Controllers
{
    public class DomainApiClient : IDisposable, IServiceProvider, IDomainApiClient
    {
        /// <summary>
        /// Page size used when a caller passes a limit of zero or below; for example, a limit of -5
        /// is sent as limit:100 in the filter.
        /// </summary>
        private const int PAGE_LIMIT = 100;
        private bool disposed = false;
        ServiceContainer services;
        /// <summary>
        /// Built once per instance with no authenticator, so one client can be used with different
        /// tokens.
        /// </summary>
        private readonly RestClient _client;

        public DomainApiClient(IServiceProvider parentProvider, string endpoint)
        {
            // Service lookups that miss this container fall through to parentProvider.
            services = new ServiceContainer(parentProvider);
            _client = new RestClient(endpoint)
            {
                UserAgent = ApiUtilities.GetUserAgent()
            };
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
            // The flag makes repeated calls do nothing, and exceptions from the container are
            // swallowed so they never escape Dispose.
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
        ~DomainApiClient()
        {
            // Runs the same container disposal as an explicit Dispose, because Dispose(bool) never
            // reads its disposing argument.
            this.Dispose(false);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                // Returns null when neither this container nor its parent chain holds the type.
                return this.services.GetService(serviceType);
            }

            return null;
        }

        public PaginationResult<MasterCategoryNavItem> GetMasterCategories(string authToken)
        {
            return GetMasterCategoriesByToken(authToken);
        }

        public PaginationResult<VideoRating> GetMasterRatings(string authToken, int page, int limit)
        {
            return GetPaginatedMasterRatingsByToken(authToken, page, limit);
        }

        public PaginationResult<VideoSeries> GetExchangeSeries(string authToken, int page, int limit)
        {
            return GetPaginatedExchangeSeriesByToken(authToken, page, limit);
        }

        public PaginationResult<MediaChannel> GetMasterChannels(string authToken, int page, int limit)
        {
            return GetPaginatedMasterChannelsByToken(authToken, page, limit);
        }

        public MasterObject<VideoSeries> AddNewExchangeSeries(string authToken, LSMasterSeries exchangeSeries)
        {
            return AddExchangeSeriesToMaster(authToken, exchangeSeries);
        }

        public PaginationResult<VideoSeries> SearchExchangeSeries(string authToken, string query, int page, int limit)
        {
            return SearchPaginatedExchangeSeriesByToken(authToken, query, page, limit);
        }

        /// <summary>
        /// Fetching the master categories for two levels from the authoritive source (Master) based on the bearer token.
        /// </summary>
        /// <param name="authToken"></param>
        /// <returns></returns>
        private PaginationResult<MasterCategoryNavItem> GetMasterCategoriesByToken(string authToken)
        {
            // No paging parameters are sent, so the whole category list comes back at once and is
            // wrapped in a PaginationResult with only Data and status filled.
            var request = new RestRequest("v1/exchange/categories/all", Method.GET);
            request.AddHeader("Authorization", string.Format("Bearer {0}", authToken));
            
            // The typed Execute deserializes the JSON array body directly into the list.
            IRestResponse<List<MasterCategoryNavItem>> response = _client.Execute<List<MasterCategoryNavItem>>(request);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                return new PaginationResult<MasterCategoryNavItem>
                {
                    ResultStatus = response.StatusCode,
                    Data = response.Data
                };
            }
            else if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                // On a 401 the result has a status but no Data, which lets callers tell a rejected
                // token apart from other failures, since those return null.
                return new PaginationResult<MasterCategoryNavItem>
                {
                    ResultStatus = response.StatusCode
                };
            }
            // Any status other than 200 or 401, including a failed transport, ends here, so
            // callers must null-check before reading ResultStatus.
            return null;
        }

        // filter={page:{page},limit:{limit}}
        private PaginationResult<VideoRating> GetPaginatedMasterRatingsByToken(string authToken, int page, int limit)
        {
            // RestSharp replaces only the {page} and {limit} tokens, and the outer braces and
            // labels stay literal. For example, page 2 with limit 0 becomes
            // v1/ratings?filter={page:2,limit:100}. The page value is passed through without
            // checks.
            var request = new RestRequest(Method.GET) { Resource = "v1/ratings?filter={page:{page},limit:{limit}}" };
            request.AddUrlSegment("page", page.ToString());
            request.AddUrlSegment("limit", limit <= 0 ? PAGE_LIMIT.ToString() : limit.ToString());
            request.AddHeader("Authorization", string.Format("Bearer {0}", authToken));

            // The untyped response keeps the body as a string, and Json.NET then maps the whole
            // paged envelope into PaginationResult.
            var response = _client.Execute(request);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                var result = JsonConvert.DeserializeObject<PaginationResult<VideoRating>>(response.Content);
                // Overwrites any status read from the body with the actual HTTP status.
                result.ResultStatus = response.StatusCode;
                return result;
            }
            else if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                return new PaginationResult<VideoRating>
                {
                    ResultStatus = response.StatusCode
                };
            }
            return null;
        }

        // filter={page:{page},limit:{limit}}
        private PaginationResult<VideoSeries> GetPaginatedExchangeSeriesByToken(string authToken, int page, int limit)
        {
            // Uses the same paging template and default limit as the ratings call, against the
            // exchange series resource.
            var request = new RestRequest(Method.GET) { Resource = "v1/exchange/series?filter={page:{page},limit:{limit}}" };
            request.AddUrlSegment("page", page.ToString());
            request.AddUrlSegment("limit", limit <= 0 ? PAGE_LIMIT.ToString() : limit.ToString());
            request.AddHeader("Authorization", string.Format("Bearer {0}", authToken));

            var response = _client.Execute(request);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                // return DESERIALIZED VALUE
                var result = JsonConvert.DeserializeObject<PaginationResult<VideoSeries>>(response.Content);
                result.ResultStatus = response.StatusCode;
                return result;
            }
            else if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                return new PaginationResult<VideoSeries>
                {
                    ResultStatus = response.StatusCode
                };
            }
            return null;
        }

        // filter={page:{page},limit:{limit}}
        private PaginationResult<MediaChannel> GetPaginatedMasterChannelsByToken(string authToken, int page, int limit)
        {
            // Same template again, for channels; a limit of 0 or below is sent as 100.
            var request = new RestRequest(Method.GET) { Resource = "v1/channels?filter={page:{page},limit:{limit}}" };
            request.AddUrlSegment("page", page.ToString());
            request.AddUrlSegment("limit", limit <= 0 ? PAGE_LIMIT.ToString() : limit.ToString());
            request.AddHeader("Authorization", string.Format("Bearer {0}", authToken));

            var response = _client.Execute(request);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                var result = JsonConvert.DeserializeObject<PaginationResult<MediaChannel>>(response.Content);
                result.ResultStatus = response.StatusCode;
                return result;
            }
            else if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                return new PaginationResult<MediaChannel>
                {
                    ResultStatus = response.StatusCode
                };
            }
            return null;
        }

        /// <summary>
        /// Add the exchange series to the master source.
        /// </summary>
        /// <param name="authToken"></param>
        /// <param name="exchangeSeries"></param>
        /// <returns></returns>
        private MasterObject<VideoSeries> AddExchangeSeriesToMaster(string authToken, LSMasterSeries exchangeSeries)
        {
            // RequestFormat is set before AddBody because AddBody uses it to pick the JSON
            // serializer for the series.
            var request = new RestRequest("v1/exchange/series", Method.POST)
            {
                RequestFormat = DataFormat.Json
            }; 
            
            request.AddHeader("Authorization", string.Format("Bearer {0}", authToken));
            request.AddBody(exchangeSeries);
            
            // Unlike the read calls, nothing branches on status here. A result always comes back,
            // with Data null when the body did not deserialize to a VideoSeries, so callers must
            // check ResultStatus.
            var response = _client.Execute<VideoSeries>(request);
            var result = new MasterObject<VideoSeries> { Data = response.Data, ResultStatus = response.StatusCode };
            
            return result;
        }

        // q={query}&filter={page:{page},limit:{limit}}
        private PaginationResult<VideoSeries> SearchPaginatedExchangeSeriesByToken(string authToken, string query, int page, int limit)
        {
            // The query fills q={query} next to the paging tokens. For example, query news, page 1
            // and limit 20 give v1/exchange/search/series?q=news&filter={page:1,limit:20}.
            var request = new RestRequest(Method.GET) { Resource = "v1/exchange/search/series?q={query}&filter={page:{page},limit:{limit}}" };
            request.AddUrlSegment("query", query);
            request.AddUrlSegment("page", page.ToString());
            request.AddUrlSegment("limit", limit <= 0 ? PAGE_LIMIT.ToString() : limit.ToString());
            request.AddHeader("Authorization", string.Format("Bearer {0}", authToken));

            var response = _client.Execute(request);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                // return DESERIALIZED VALUE
                var content = response.Content;   // raw content as string
                PaginationResult<VideoSeries> result = JsonConvert.DeserializeObject<PaginationResult<VideoSeries>>(content);
                result.ResultStatus = response.StatusCode;

                return result;
            }
            else if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                return new PaginationResult<VideoSeries>
                {
                    ResultStatus = response.StatusCode
                };
            }
            return null;
        }
    }

}
