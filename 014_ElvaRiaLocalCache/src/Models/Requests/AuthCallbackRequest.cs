/*
 * Request body carrying a single Code string for an auth callback.
 */
namespace ElvaRia.LocalCache.Models.Requests
{
    public class AuthCallbackRequest
    {
        public string Code { get; set; }
    }
}
