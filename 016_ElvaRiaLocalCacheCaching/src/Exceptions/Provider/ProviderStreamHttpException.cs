using System.Net;

namespace ElvaRia.LocalCache.Caching.Exceptions.Provider
{
    /// <summary>
    /// The provider's server answered with a status other than success; the status is passed on
    /// to the cache's own caller.
    /// </summary>
    public class ProviderStreamHttpException : CachingException
    {
        public HttpStatusCode StatusCode { get; }

        public ProviderStreamHttpException(HttpStatusCode statusCode, string message) : base(message)
        {
            StatusCode = statusCode;
        }
    }
}
