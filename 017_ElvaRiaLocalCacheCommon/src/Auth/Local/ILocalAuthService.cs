/*
 * Contract for storing a local user's credentials and checking a username and password against
 * them.
 */
using System.Security.Cryptography;

namespace ElvaRia.LocalCache.Common.Auth.Local
{
    public interface ILocalAuthService
    {
        void SetUser(string username, string password);
        bool CheckPassword(string username, string password);
    }
}
