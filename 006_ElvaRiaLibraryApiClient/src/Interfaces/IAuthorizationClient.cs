using ElvaRia.Library.Api.Client.Models.Authorization.Client;

namespace ElvaRia.Library.Api.Client.Interfaces
{
    public interface IAuthorizationClient
    {
        CvTokenResponse RequestAccessToken(string userName, string password);

        CvTokenResponse RequestAccessTokenByRefreshToken(string refreshToken);

        CvTokenResponse RequestAccessTokenByAuthorizationCode(string authCode);

        CvTokenResponse RequestHeartbeatToken(string scope);
    }
}
