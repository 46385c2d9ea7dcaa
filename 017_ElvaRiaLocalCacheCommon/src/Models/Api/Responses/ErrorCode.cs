/*
 * Numeric API error codes, with the auth group starting at 10000.
 */
namespace ElvaRia.LocalCache.Common.Models.Api.Responses
{
    public enum ErrorCode
    {
        // Auth
        AuthMissingCode = 10000,
        AuthInvalidCode = 10001,
    }
}
