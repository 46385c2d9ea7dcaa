/*
 * Fetches exchange data from a remote API for the client component and returns it in flat lists.
 * Channels, video ratings and video series are gathered page by page, and the category tree is
 * flattened into path-named entries. Single calls check a tracking code or add a video or series.
 * Most public methods first point the process-wide default WebRequest proxy at
 * ConnectivityHelper's settings, then hand off to a private helper. Each helper reads the current
 * access token from ExchangeServiceProvider and calls one of the two API clients made in the
 * constructor. On an Unauthorized status a helper asks the authorization manager to refresh the
 * token and tries again, either by recursion with a shrinking attempt count or with one direct
 * retry. Failures inside the helpers are logged through LoggerManager and turned into null, false
 * or a partial list instead of being thrown, so callers must tell these results apart.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using ElvaRia.Exchange.Client.Component.Models;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Interfaces;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Models.Authorization.Client;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Exchange.Client.Component
{
    /// <summary>
    /// Instances keep the two API clients for their lifetime, while token state lives in
    /// ExchangeServiceProvider's authorization manager, which every helper reads again for each
    /// request.
    /// </summary>
    public class MasterExchangeVideoManager
    {
        /// <summary>
        /// Page size sent with every paged request; how many pages the loops in the public getters
        /// walk depends on how the server splits its data by this size.
        /// </summary>
        private const int DEFAULT_PAGE_SIZE = 100;
        /// <summary>
        /// Starting attempt budget for the paged helpers. Each Unauthorized reply spends one, and a
        /// helper called with 0 returns null without sending a request. With 3, a page gets at most
        /// three requests and three token refreshes before giving up.
        /// </summary>
        private const int MAX_RETRY = 3;

        private static object _lock;
        /// <summary>
        /// Client for channels, ratings, series, series search, categories and adding series.
        /// </summary>
        private IDomainApiClient _domainApiClient;
        /// <summary>
        /// Client for the tracking-code lookup and for adding videos.
        /// </summary>
        private IOnlineCommonService _internalApiClient;

        /// <summary>
        /// Builds both API clients; if either factory throws, the exception is logged and not
        /// rethrown, so the object is still created.
        /// </summary>
        public MasterExchangeVideoManager()
        {
            try
            {
                _lock = new object();
                _domainApiClient = ElvaRia.Library.Api.Client.DomainApiClientFactory.CreateServiceClient(null);
                _internalApiClient = ElvaRia.Library.Api.Client.OnlineCommonServiceClientFactory.CreateServiceClient(null);
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while initializing the domain API service client.", "{949D5E1F-8450-4B59-B359-2D59EB2A6D12}");
            }
        }

        /// <summary>
        /// Turns the category tree into one flat list, with each entry carrying its id and a full
        /// path name. Roots and their descendants are listed depth-first, a parent always before
        /// its children: a root A with child B that has child C gives A, A-&gt;B, A-&gt;B-&gt;C.
        /// Returns an empty list when the tree can't be fetched, and whatever was formatted so far
        /// if an exception is thrown.
        /// </summary>
        public IEnumerable<ElvaRia.Exchange.Client.Component.Models.NewHomeCategory> GetAllFormattedCategories()
        {
            List<ElvaRia.Exchange.Client.Component.Models.NewHomeCategory> formattedCategories = null;
            try
            {
                formattedCategories = new List<ElvaRia.Exchange.Client.Component.Models.NewHomeCategory>();
                var allCategories = new List<CategoryParentStructure>();
                // Null here covers every failure of the fetch, including a failed token refresh,
                // so the caller sees an empty list rather than null.
                var categoryTree = GetAllMasterCategoriesForNav();
                if (categoryTree == null)
                    return formattedCategories;

                CategoryParentStructure all;
                foreach (var category in categoryTree)
                {
                    // Roots get a null parent, which is what stops the name recursion in
                    // CreateHomeCategory; Children is carried over so the descent below can walk
                    // it.
                    all = new CategoryParentStructure
                    {
                        Name = category.Name,
                        DateCreated = category.DateCreated,
                        Id = category.Id,
                        TypeId = category.TypeId,
                        Status = category.Status,
                        ParentCategory = null,
                        Children = category.Children
                    };

                    allCategories.Add(all);
                    // PopulateAllChildrenCategories is lazy, and AddRange drains it right after
                    // its root is added, which keeps each subtree directly behind its root in the
                    // list.
                    allCategories.AddRange(PopulateAllChildrenCategories(all));
                }

                // Formatting happens only after the whole tree is flattened, so an exception
                // during flattening leaves the result empty.
                foreach (var cat in allCategories)
                {
                    formattedCategories.Add(CreateHomeCategory(cat));
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while formatting the hierarchy category into flat category structure.", "{35390C70-224E-44CB-8C09-4900F03DA17A}");
            }

            return formattedCategories;
        }

        /// <summary>
        /// Collects every channel page into one list. Page 1 is fetched first to learn TotalPages;
        /// with TotalPages 3 the loop then fetches pages 2 and 3. A null first page makes the
        /// method return null, while a later page that fails is skipped and the rest are kept. An
        /// exception is logged and the items gathered so far are returned.
        /// </summary>
        public IEnumerable<MediaChannel> GetBroadcastChannels()
        {
            List<MediaChannel> broadcastChannels = null;
            try
            {
                broadcastChannels = new List<MediaChannel>();
                // Sets the process-wide default proxy for WebRequest, so it applies to every later
                // request in the process that relies on the default, not only to these calls.
                WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();
                var allPages = GetBroadcastChannelsByPage(1, MAX_RETRY);
                // Null, unlike an empty list, tells the caller the first page failed after logging
                // and retries.
                if (allPages == null)
                    return null;

                if (allPages.Data != null)
                    broadcastChannels.AddRange(allPages.Data);

                if (allPages.Pagination != null && allPages.Pagination.TotalPages > 1)
                {
                    // Runs from 2 through TotalPages inclusive, since page 1 is already in the
                    // list.
                    for (var page = 2; page < allPages.Pagination.TotalPages + 1; page++)
                    {
                        var remaining = GetBroadcastChannelsByPage(page, MAX_RETRY);
                        // A page that still fails after its own retries is skipped here; its
                        // failure was already logged in the helper.
                        if (remaining != null && remaining.Data != null)
                            broadcastChannels.AddRange(remaining.Data);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while getting the exchange channels from server.", "{312153EB-B254-4A19-AD98-99250CABACDE}");
            }

            return broadcastChannels;
        }

        /// <summary>
        /// Uses the same paging flow as GetBroadcastChannels over rating pages. It returns null if
        /// page 1 fails, skips pages that fail later, and returns what was gathered when an
        /// exception occurs.
        /// </summary>
        public IEnumerable<VideoRating> GetVieoRatings()
        {
            List<VideoRating> videoRatings = null;
            try
            {
                videoRatings = new List<VideoRating>();
                WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();

                var allPages = GetVideoRatingsByPage(1, MAX_RETRY);
                if (allPages == null)
                    return null;

                if (allPages.Data != null)
                    videoRatings.AddRange(allPages.Data);

                if (allPages.Pagination != null && allPages.Pagination.TotalPages > 1)
                {
                    for (var page = 2; page < allPages.Pagination.TotalPages + 1; page++)
                    {
                        var remaining = GetVideoRatingsByPage(page, MAX_RETRY);
                        if (remaining != null && remaining.Data != null)
                            videoRatings.AddRange(remaining.Data);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while getting video ratings from server.", "{69F2D544-2964-48F7-AB90-0525CEF3CBE7}");
            }

            return videoRatings;
        }

        /// <summary>
        /// Uses the same paging flow as GetBroadcastChannels over series pages, with the same null,
        /// skipped-page and partial-list outcomes.
        /// </summary>
        public IEnumerable<VideoSeries> GetVieoSeries()
        {
            List<VideoSeries> videoSeries = null;
            try
            {
                videoSeries = new List<VideoSeries>();
                WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();

                var allPages = GetVideoSeriesByPage(1, MAX_RETRY);
                if (allPages == null)
                    return null;

                if (allPages.Data != null)
                    videoSeries.AddRange(allPages.Data);

                if (allPages.Pagination != null && allPages.Pagination.TotalPages > 1)
                {
                    for (var page = 2; page < allPages.Pagination.TotalPages + 1; page++)
                    {
                        var remaining = GetVideoSeriesByPage(page, MAX_RETRY);
                        if (remaining != null && remaining.Data != null)
                            videoSeries.AddRange(remaining.Data);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while getting video series from server.", "{4A804FA7-8280-4D85-8727-E3C859193563}");
            }

            return videoSeries;
        }

        /// <summary>
        /// Pages through series matching query in the same way; query is passed unchanged to every
        /// page request, so all pages belong to the same search.
        /// </summary>
        public IEnumerable<VideoSeries> SearchVieoSeries(string query)
        {
            List<VideoSeries> videoSeries = null;
            try
            {
                videoSeries = new List<VideoSeries>();
                WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();

                var allPages = SearchVideoSeriesByPage(query, 1, MAX_RETRY);
                if (allPages == null)
                    return null;

                if (allPages.Data != null)
                    videoSeries.AddRange(allPages.Data);

                if (allPages.Pagination != null && allPages.Pagination.TotalPages > 1)
                {
                    for (var page = 2; page < allPages.Pagination.TotalPages + 1; page++)
                    {
                        var remaining = SearchVideoSeriesByPage(query, page, MAX_RETRY);
                        if (remaining != null && remaining.Data != null)
                            videoSeries.AddRange(remaining.Data);
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while searching video series from server.", "{F68FFCAA-6007-409C-B4C9-60791D4DFA69}");
            }

            return videoSeries;
        }

        /// <summary>
        /// Gives a tri-state answer from HasVideoUploaded: true when the server holds a video for
        /// the tracking code, false when it answers NotFound, and null when the status couldn't be
        /// settled.
        /// </summary>
        public bool? VideoUploaded(string trackingCode)
        {
            WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();
            return HasVideoUploaded(trackingCode);
        }

        /// <summary>
        /// Returns true only when the add call answers OK, either on the first try or after one
        /// token refresh.
        /// </summary>
        public bool AddVideoToExchange(LSMasterVideo exchangeVideo)
        {
            WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();
            return AddVideoToMaster(exchangeVideo);
        }

        /// <summary>
        /// Returns the series the server sends back on OK, otherwise null.
        /// </summary>
        public VideoSeries AddSeriesToExchange(LSMasterSeries exchangeSeries)
        {
            WebRequest.DefaultWebProxy = ConnectivityHelper.GetProxySettings();
            return AddSeriesToMaster(exchangeSeries);
        }

        /// <summary>
        /// Fetches one page of channels, spending one unit of maxRetry per Unauthorized reply. Each
        /// such reply triggers a token refresh and a recursive call with maxRetry reduced by one,
        /// and a call with 0 returns null before any request. OK returns the page; a null result,
        /// any other status or an exception gives null.
        /// </summary>
        private PaginationResult<MediaChannel> GetBroadcastChannelsByPage(int page, int maxRetry)
        {
            try
            {
                // Ends the recursion; with MAX_RETRY 3, the fourth call lands here.
                if (maxRetry == 0)
                    return null;

                // Read again on every attempt, so a retry uses whatever token the authorization
                // manager holds after the refresh below.
                var accessToken = ExchangeServiceProvider.Instance.AuthorizationManager.GetAccessToken();
                var result = _domainApiClient.GetMasterChannels(accessToken, page, DEFAULT_PAGE_SIZE);
                if (result != null)
                {
                    if (result.ResultStatus == HttpStatusCode.Unauthorized)
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, "Authorization has been denied for this request.", "{A0FD9561-3D3D-4A03-A00E-7B2CA8B43B81}");
                        // The refresh result is not inspected here; the next attempt simply reads
                        // the token again.
                        ExchangeServiceProvider.Instance.AuthorizationManager.ObtainAuthorizationTokenByRefreshToken();
                        // The prefix decrement passes the reduced count into the recursive call.
                        return GetBroadcastChannelsByPage(page, --maxRetry);
                    }
                    else if (result.ResultStatus == HttpStatusCode.OK)
                    {
                        // Only OK hands back the page; the caller reads Data and Pagination from
                        // it.
                        return result;
                    }
                    else
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to get the channel information due to Http error: {0}", result.ResultStatus), "{45FEAB88-C832-4644-94C2-4C1B27F76E9B}");
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("An error occurred while getting the exchange channels from server at page {0}.", page), "{3FE05C35-2D14-42A9-9328-FBDA859CD500}");
            }

            return null;
        }

        /// <summary>
        /// Uses the same Unauthorized-refresh-recurse scheme as GetBroadcastChannelsByPage, for
        /// rating pages: OK returns the page, and anything else or an exhausted budget gives null.
        /// </summary>
        private PaginationResult<VideoRating> GetVideoRatingsByPage(int page, int maxRetry)
        {
            try
            {
                if (maxRetry == 0)
                    return null;

                var accessToken = ExchangeServiceProvider.Instance.AuthorizationManager.GetAccessToken();
                var result = _domainApiClient.GetMasterRatings(accessToken, page, DEFAULT_PAGE_SIZE);
                if (result != null)
                {
                    if (result.ResultStatus == HttpStatusCode.Unauthorized)
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, "Authorization has been denied for this request.", "{EAF5536F-E859-42DD-817D-76CEBF922115}");
                        ExchangeServiceProvider.Instance.AuthorizationManager.ObtainAuthorizationTokenByRefreshToken();
                        return GetVideoRatingsByPage(page, --maxRetry);
                    }
                    else if (result.ResultStatus == HttpStatusCode.OK)
                    {
                        return result;
                    }
                    else
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to get the rating information due to Http error: {0}", result.ResultStatus), "{F382D0FA-8062-47B0-B230-59FB3AFA7817}");
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("An error occurred while getting the video ratings from server at page {0}.", page), "{9ACED6A2-F7A7-4A0E-B1AA-1EA7C7B01CE6}");
            }

            return null;
        }

        /// <summary>
        /// Uses the same Unauthorized-refresh-recurse scheme as GetBroadcastChannelsByPage, for
        /// series pages.
        /// </summary>
        private PaginationResult<VideoSeries> GetVideoSeriesByPage(int page, int maxRetry)
        {
            try
            {
                if (maxRetry == 0)
                    return null;

                var accessToken = ExchangeServiceProvider.Instance.AuthorizationManager.GetAccessToken();
                var result = _domainApiClient.GetExchangeSeries(accessToken, page, DEFAULT_PAGE_SIZE);
                if (result != null)
                {
                    if (result.ResultStatus == HttpStatusCode.Unauthorized)
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, "Authorization has been denied for this request.", "{036E0F08-9B0A-4443-8111-C39E466BD6BE}");
                        ExchangeServiceProvider.Instance.AuthorizationManager.ObtainAuthorizationTokenByRefreshToken();
                        return GetVideoSeriesByPage(page, --maxRetry);
                    }
                    else if (result.ResultStatus == HttpStatusCode.OK)
                    {
                        return result;
                    }
                    else
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to get the series information due to Http error: {0}", result.ResultStatus), "{3866A589-0033-4F3C-9B5B-C70068762607}");
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("An error occurred while getting the video series from server at page {0}.", page), "{9BF18795-0847-4831-ACBF-DC95B6F46386}");
            }

            return null;
        }

        /// <summary>
        /// Uses the same Unauthorized-refresh-recurse scheme for search result pages, sending query
        /// with every attempt so retries repeat the same search.
        /// </summary>
        private PaginationResult<VideoSeries> SearchVideoSeriesByPage(string query, int page, int maxRetry)
        {
            try
            {
                if (maxRetry == 0)
                    return null;

                var accessToken = ExchangeServiceProvider.Instance.AuthorizationManager.GetAccessToken();
                var result = _domainApiClient.SearchExchangeSeries(accessToken, query, page, DEFAULT_PAGE_SIZE);
                if (result != null)
                {
                    if (result.ResultStatus == HttpStatusCode.Unauthorized)
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, "Authorization has been denied for this request.", "{49CF5271-F2E9-4E74-94B1-F6F33C6C5666}");
                        ExchangeServiceProvider.Instance.AuthorizationManager.ObtainAuthorizationTokenByRefreshToken();
                        return SearchVideoSeriesByPage(query, page, --maxRetry);
                    }
                    else if (result.ResultStatus == HttpStatusCode.OK)
                    {
                        return result;
                    }
                    else
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to search series information due to Http error: {0}", result.ResultStatus), "{CFA18D3D-9BE4-4D76-A0B8-3F2542E7361A}");
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("An error occurred while searching video series from server at page {0}.", page), "{C63CB6B6-7BF3-4083-B79B-27C36046F754}");
            }

            return null;
        }

        /// <summary>
        /// Fetches the whole category tree in one request, with a single retry instead of
        /// recursion. On Unauthorized it refreshes the token and calls again with the access_token
        /// from the refresh response itself. OK returns the tree's Data, and everything else gives
        /// null.
        /// </summary>
        private IEnumerable<MasterCategoryNavItem> GetAllMasterCategoriesForNav()
        {
            try
            {
                var accessToken = ExchangeServiceProvider.Instance.AuthorizationManager.GetAccessToken();
                var result = _domainApiClient.GetMasterCategories(accessToken);
                if (result != null)
                {
                    if (result.ResultStatus == HttpStatusCode.Unauthorized)
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, "Authorization has been denied for this request.", "{3B9D107B-A522-4D72-B25F-FAE198464956}");
                        var authorizationResponse = ExchangeServiceProvider.Instance.AuthorizationManager.ObtainAuthorizationTokenByRefreshToken();
                        // If the refresh gives no response or an empty token, no retry is made and
                        // control falls through to the final return null.
                        if (authorizationResponse != null && !String.IsNullOrEmpty(authorizationResponse.access_token))
                        {
                            // Uses the new token directly rather than reading it back from the
                            // authorization manager.
                            var retryResult = _domainApiClient.GetMasterCategories(authorizationResponse.access_token);
                            if (retryResult == null)
                                return null;

                            if (retryResult.ResultStatus == HttpStatusCode.OK)
                            {
                                return retryResult.Data;
                            }
                            else
                            {
                                LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to get the exchange category information with second attempt due to Http error: {0}", retryResult.ResultStatus), "{B2A5940D-B1E0-40DC-9327-284746EB24C0}");
                                return null;
                            }
                        }
                    }
                    else if (result.ResultStatus == HttpStatusCode.OK)
                    {
                        return result.Data;
                    }
                    else
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to get the exchange category information due to Http error: {0}", result.ResultStatus), "{BDE016D4-CCDF-44DF-8FBA-175509C83804}");
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while getting the exchange categories from server.", "{08FD7F3B-DC7C-43C5-AC32-50E608427777}");
            }

            return null;
        }

        /// <summary>
        /// Lazily walks the parent's subtree depth-first in pre-order. Each child is yielded as a
        /// new CategoryParentStructure whose ParentCategory points at the new copy of its parent,
        /// not at the server's node. That chain of copies is what CreateHomeCategory follows to
        /// build path names. A node with null or empty Children yields nothing, which ends the
        /// recursion.
        /// </summary>
        private IEnumerable<CategoryParentStructure> PopulateAllChildrenCategories(CategoryParentStructure parent)
        {
            if (parent.Children != null && parent.Children.Count > 0)
            {
                foreach (var child in parent.Children)
                {
                    var childCategory = new CategoryParentStructure
                    {
                        Name = child.Name,
                        DateCreated = child.DateCreated,
                        Id = child.Id,
                        TypeId = child.TypeId,
                        Status = child.Status,
                        ParentCategory = parent,
                        Children = child.Children
                    };

                    // Each child is yielded before its own descendants, which gives the pre-order
                    // sequence.
                    yield return childCategory;

                    // The copy, not child, is passed on so that grandchildren link to it as their
                    // parent.
                    var grandChildren = PopulateAllChildrenCategories(childCategory);
                    foreach (var grandChild in grandChildren)
                    {
                        yield return grandChild;
                    }
                }
            }
        }

        /// <summary>
        /// Builds the flat entry from a node: the id is copied, and the name is the path of names
        /// from the root down, joined by "-&gt;". For a node C under B under root A, nameFunc(C) =
        /// nameFunc(B) + "-&gt;C" = "A-&gt;B-&gt;C". Null input returns null.
        /// </summary>
        private ElvaRia.Exchange.Client.Component.Models.NewHomeCategory CreateHomeCategory(CategoryParentStructure categoryParentStructure)
        {
            if (categoryParentStructure == null)
                return null;

            var category = new ElvaRia.Exchange.Client.Component.Models.NewHomeCategory
            {
                Id = categoryParentStructure.Id
            };

            // Declared first and assigned afterwards so the lambda can call itself through the
            // variable.
            Func<CategoryParentStructure, string> nameFunc = null;
            nameFunc = cat => cat != null ? (cat.ParentCategory != null ? nameFunc(cat.ParentCategory) + "->" + cat.Name : cat.Name) : "";
            category.Name = nameFunc(categoryParentStructure);
            return category;
        }

        /// <summary>
        /// Looks up a video by trackingCode and maps the reply to three outcomes: NotFound gives
        /// false, OK with Data whose Id is above 0 gives true, and anything else gives null. On
        /// Unauthorized it retries once with the token returned by the refresh and maps the retry
        /// the same way. A failed refresh, a null reply or an exception also give null.
        /// </summary>
        private bool? HasVideoUploaded(string trackingCode)
        {
            try
            {
                var accessToken = ExchangeServiceProvider.Instance.AuthorizationManager.GetAccessToken();
                var result = _internalApiClient.GetMasterVideoByTrackingCode(accessToken, trackingCode);
                if (result != null)
                {
                    if (result.ResultStatus == HttpStatusCode.Unauthorized)
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, "Authorization has been denied for this request.", "{F0529A11-5255-4CF4-B4A4-2ED23EB907D1}");
                        var authorizationResponse = ExchangeServiceProvider.Instance.AuthorizationManager.ObtainAuthorizationTokenByRefreshToken();
                        if (authorizationResponse != null && !String.IsNullOrEmpty(authorizationResponse.access_token))
                        {
                            var retryResult = _internalApiClient.GetMasterVideoByTrackingCode(authorizationResponse.access_token, trackingCode);
                            if (retryResult == null)
                                return null;

                            if (retryResult.ResultStatus == HttpStatusCode.NotFound)
                                return false;
                            else if (retryResult.ResultStatus == HttpStatusCode.OK && retryResult.Data != null && retryResult.Data.Id > 0)
                                return true;
                            else
                                LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to check the video upload status with second attempt due to Http error: {0}", retryResult.ResultStatus), "{E559140F-9770-4303-A3E1-9A0AC0669942}");
                            return null;
                        }
                    }
                    else if (result.ResultStatus == HttpStatusCode.NotFound)
                    {
                        return false;
                    }
                    else if (result.ResultStatus == HttpStatusCode.OK && result.Data!=null && result.Data.Id>0)
                    {
                        return true;
                    }
                    else
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to check the video upload status due to Http error: {0}", result.ResultStatus), "{02846E4C-5DC5-4324-B195-6604B5DC60D2}");
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while checking the video upload status.", "{42F3EC74-1C80-4E91-9491-982E09BCC661}");
            }

            return null;
        }

        /// <summary>
        /// Sends the video and reads back only the HTTP status. OK on the first call, or on the
        /// single retry after an Unauthorized reply and token refresh, gives true. Any other
        /// status, a failed refresh or an exception gives false.
        /// </summary>
        private bool AddVideoToMaster(LSMasterVideo exchangeVideo)
        {
            try
            {
                var accessToken = ExchangeServiceProvider.Instance.AuthorizationManager.GetAccessToken();
                var result = _internalApiClient.AddNewExchangeVideo(accessToken, exchangeVideo);
                if (result == HttpStatusCode.Unauthorized)
                {
                    LoggerManager<CvLogger>.RecordMessage(null, "Authorization has been denied for this request.", "{7496CD75-699E-4F62-86B1-CC9E75870616}");
                    var authorizationResponse = ExchangeServiceProvider.Instance.AuthorizationManager.ObtainAuthorizationTokenByRefreshToken();
                    // If the refresh yields no usable token, no retry is sent and the method ends
                    // at the final return false.
                    if (authorizationResponse != null && !String.IsNullOrEmpty(authorizationResponse.access_token))
                    {
                        var retryResult = _internalApiClient.AddNewExchangeVideo(authorizationResponse.access_token, exchangeVideo);
                        if (retryResult == HttpStatusCode.OK)
                        {
                            return true;
                        }
                        else
                        {
                            LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to upload the video to Exchange with second attempt due to Http error: {0}", retryResult), "{6753E527-755E-4ECE-A501-E6F04DB9BD97}");
                            return false;
                        }

                    }
                }
                else if (result == HttpStatusCode.OK)
                {
                    return true;
                }
                else
                {
                    LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to upload the video to Exchange due to Http error: {0}", result), "{2BB71F41-9E8C-4C13-B18B-4D3AD4DD04DA}");
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while uploading the video to Exchange.", "{16CB36DF-C35A-4A33-A8EE-1CB319190BCC}");
            }

            return false;
        }

        /// <summary>
        /// Sends the series and returns the VideoSeries in the reply's Data on OK. On Unauthorized
        /// it retries once with the refreshed token, like the other single-retry helpers. Other
        /// statuses, a failed refresh or an exception give null.
        /// </summary>
        private VideoSeries AddSeriesToMaster(LSMasterSeries exchangeSeries)
        {
            try
            {
                var accessToken = ExchangeServiceProvider.Instance.AuthorizationManager.GetAccessToken();
                var result = _domainApiClient.AddNewExchangeSeries(accessToken, exchangeSeries);
                if (result.ResultStatus == HttpStatusCode.Unauthorized)
                {
                    LoggerManager<CvLogger>.RecordMessage(null, "Authorization has been denied for this request.", "{40DD362D-35C7-40A1-8510-942C2736BEBC}");
                    var authorizationResponse = ExchangeServiceProvider.Instance.AuthorizationManager.ObtainAuthorizationTokenByRefreshToken();
                    if (authorizationResponse != null && !String.IsNullOrEmpty(authorizationResponse.access_token))
                    {
                        var retryResult = _domainApiClient.AddNewExchangeSeries(authorizationResponse.access_token, exchangeSeries);
                        if (retryResult.ResultStatus == HttpStatusCode.OK)
                        {
                            return retryResult.Data;
                        }
                        else
                        {
                            LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to add series name to Exchange with second attempt due to Http error: {0}", retryResult.ResultStatus), "{E1352866-9E72-4571-9922-99BD0E6A92DB}");
                            return null;
                        }
                    }
                }
                else if (result.ResultStatus == HttpStatusCode.OK)
                {
                    return result.Data;
                }
                else
                {
                    LoggerManager<CvLogger>.RecordMessage(null, String.Format("Failed to add series name to Exchange due to Http error: {0}", result.ResultStatus), "{A1287B9C-D3EC-4FEE-88AF-C4D28F6DCD1E}");
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "An error occurred while adding series name to Exchange.", "{88EC9EE8-2D5C-4DE3-8C7C-426A2D13A292}");
            }

            return null;
        }
    }
}
