/*
 * Request body holding access and refresh token strings in snake-case properties.
 */
namespace ElvaRia.LocalCache.Models.Requests
{
    public class SetTokensRequest
    {
        public string access_token { get; set; }
        public string refresh_token { get; set; }
    }
}
