/*
 * API error body: a message fixed at construction, plus optional, settable Details text.
 */
namespace ElvaRia.LocalCache.Common.Models.Api.Responses
{
    public class ErrorResponse
    {
        public ErrorResponse(string message)
        {
            Message = message;
        }

        public string Message { get; }
        public string Details { get; set; }
    }
}
