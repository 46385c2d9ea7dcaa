/*
 * Result of a proxy test. Overall Success is read straight from the Http result, so Http must be
 * set before Success is read.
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
