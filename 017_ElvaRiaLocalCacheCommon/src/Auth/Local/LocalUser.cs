/*
 * Stored credential record: a username and its hashed password string.
 */
using System.Security.Cryptography;

namespace ElvaRia.LocalCache.Common.Auth.Local
{
    public class LocalUser
    {
        public string Username { get; set; }
        public string HashedPassword { get; set; }
    }
}
