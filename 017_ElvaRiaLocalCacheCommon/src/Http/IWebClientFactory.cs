/*
 * Contract for obtaining a WebClient, optionally with a base URL, a WebClientConfig, or both.
 */
namespace ElvaRia.LocalCache.Common.Http
{
    public interface IWebClientFactory
    {
        WebClient GetClient();
        WebClient GetClient(WebClientConfig config);
        WebClient GetClient(string baseUrl);
        WebClient GetClient(string baseUrl, WebClientConfig config);
    }
}
