using ElvaRia.Library.Api.Client.Models.HomeApi;

namespace ElvaRia.Library.Api.Client.Interfaces
{
    public interface IHomeApiClient
    {
        bool UploadSubtitle(HomeSubtitle subtitle, byte[] fileData);
    }
}
