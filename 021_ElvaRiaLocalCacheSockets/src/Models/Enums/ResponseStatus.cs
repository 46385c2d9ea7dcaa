/*
 * The codes are explicit four-digit numbers grouped by their leading digit, and the default value
 * 0 matches no member.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Enums
{
    public enum ResponseStatus
    {
        Disconnected = 1100,
        AlreadyAuthenticated = 1200,
        AuthenticationRequest = 1250,

        Ok = 2000,
        Authenticated = 2100,

        BadRequest = 4000,
        UnAuthorized = 4010,
        NotFound = 4040,

        InternalServerError = 5000
    }
}
