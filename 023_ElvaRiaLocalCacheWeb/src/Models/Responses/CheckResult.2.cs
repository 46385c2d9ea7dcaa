/*
 * One check outcome as the checks API returns it: a success flag and a message.
 */
namespace ElvaRia.LocalCache.Web.Models.Responses
{
    public class CheckResult
    {
        public bool Success { get; set; }
        public string Message { get; set; }
    }
}
