/*
 * An error response that pairs its message with an ErrorCode fixed at construction.
 */
namespace ElvaRia.LocalCache.Common.Models.Api.Responses
{
    public class ErrorCodeResponse : ErrorResponse
    {
        public ErrorCode ErrorCode { get; }

        public ErrorCodeResponse(ErrorCode errorCode, string message) : base(message)
        {
            this.ErrorCode = errorCode;
        }
    }
}
