using ElvaRia.Library.Api.Client.Models;

namespace ElvaRia.Library.Api.Client.Interfaces
{
    public interface IDomainApiClient
    {
        PaginationResult<MasterCategoryNavItem> GetMasterCategories(string authToken);

        PaginationResult<VideoRating> GetMasterRatings(string authToken, int page, int limit);

        PaginationResult<VideoSeries> GetExchangeSeries(string authToken, int page, int limit);

        PaginationResult<MediaChannel> GetMasterChannels(string authToken, int page, int limit);

        MasterObject<VideoSeries> AddNewExchangeSeries(string authToken, LSMasterSeries exchangeSeries);

        PaginationResult<VideoSeries> SearchExchangeSeries(string authToken, string query, int page, int limit);
    }
}
