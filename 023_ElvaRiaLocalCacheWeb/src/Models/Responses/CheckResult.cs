/*
 * Pass or fail result of a check, with a message.
 */
namespace ElvaRia.LocalCache.Web.Models.Responses
{
    public class CheckResult
    {
        public bool Success { get; set; }
        public string Message { get; set; }
    }
}
