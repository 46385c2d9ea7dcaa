/*
 * Wraps the result of a proxy test. The overall Success reads Http.Success, so reading it before
 * Http is set throws a NullReferenceException.
 */
namespace ElvaRia.LocalCache.Web.Models.Responses
{
    public class ProxyTestResponse
    {
        public bool Success => Http.Success;
        
        public ProxyTestResult Http { get; set; }
    }

    public class ProxyTestResult
    {
        public bool Success { get; }
        public string Message { get; }

        public ProxyTestResult(bool success, string message)
        {
            Success = success;
            Message = message;
        }
    }
}
