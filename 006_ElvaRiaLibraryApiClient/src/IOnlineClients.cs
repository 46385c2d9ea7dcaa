namespace ElvaRia.Library.Api.Client
{
    public interface IWebplayerApiClient
    {
        Video GetVideoMetadataByTrackingCode(string trackingCode);
    }

    public interface IThumbApiClient
    {
        string GetUrlByTrackingCode(string trackingCode);
    }

    public interface IOnlineService
    {
        SsoUrlDetails GetSchoolSso(string schoolId);
    }

    public interface IOnlineApiClient
    {
        OnlineLink GetOnlineLinkByTrackingCode(string customerGuid, string trackingCode);
    }
}
