using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Common.Auth
{
    /// <summary>
    /// Wrapper for fetching auth tokens
    /// </summary>
    public interface IAuthProvider
    {
        /// <summary>
        /// Returns the up to date token
        /// </summary>
        Task<string> GetToken();
        /// <summary>
        /// Temporary function for use until auth can login sso accounts
        /// </summary>
        [System.Obsolete("This is a temporary function for use until Auth can login sso accounts")]
        Task SetTokens(string accessToken, string refreshToken);
        /// <summary>
        /// Completes authorization with a code
        /// </summary>
        Task CompleteAuthorization(string code);
        /// <summary>
        /// Attempts to complete refresh authorization for shared clients
        /// </summary>
        [System.Obsolete("This is a temporary function for use until Auth can login sso accounts")]
        Task CompleteRefreshAuthorization(string clientId, string refreshToken);
        /// <summary>
        /// Returns the up to date public token
        /// </summary>
        Task<string> GetPublicToken();
    }

    

    public static class Policies
    {
        public const string ALLOW_BEFORE_SETUP = "AllowBeforeSetup";
        public const string DISALLOW_BEFORE_SETUP = "DisallowBeforeSetup";
    }
}
