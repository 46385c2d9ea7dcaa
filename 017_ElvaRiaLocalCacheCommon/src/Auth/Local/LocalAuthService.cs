/*
 * Keeps one local user in the object store under a single key and verifies logins against it.
 * SetUser validates its input, hashes the password with a fresh random salt and overwrites
 * whatever user was stored before. CheckPassword loads that user and compares the username
 * exactly. It then hashes the given password the same way the stored value was made and compares
 * the two strings.
 */
using System;
using System.Security.Cryptography;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Hashing;

namespace ElvaRia.LocalCache.Common.Auth.Local
{
    public class LocalAuthService : ILocalAuthService
    {
        private readonly IObjectStore _objectStore;
        private readonly IHashGenerator _hashGenerator;
        private const string UserStoreKey = "localuser";
        private const int SaltLength = 16;
        /// <summary>
        /// PBKDF2 round count; the stored value does not record it, so changing it makes every
        /// salted hash stored earlier stop matching.
        /// </summary>
        private const int Iterations = 100000;
        public LocalAuthService(IObjectStore objectStore)
        {
            _objectStore = objectStore;
            _hashGenerator = HashGenerators.Sha256;
        }
        public void SetUser(string username, string password)
        {
            if (String.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));
            if (String.IsNullOrWhiteSpace(password))
                throw new ArgumentNullException(nameof(password));
            _objectStore.Set(UserStoreKey, new LocalUser
            {
                Username = username,
                HashedPassword = HashPassword(password)
            });
        }

        public bool CheckPassword(string username, string password)
        {
            LocalUser user = GetUser();
            if (user == null)
                return false;
            // Ordinal, case-sensitive comparison; a null username gives false here.
            if (!user.Username.Equals(username))
                return false;
            // A stored hash without a "salt:" part is the earlier unsalted SHA-256 form, still checked as such.
            int split = user.HashedPassword.IndexOf(':');
            // Base 64 never contains ':', so the first colon always ends the salt. For example, a
            // 16-byte salt encodes to 24 characters and the 32-byte hash to 44, so a stored value
            // is 69 characters long with the colon at index 24.
            string hashed = split < 0 ? _hashGenerator.Hash(password) : HashPassword(password, user.HashedPassword.Substring(0, split));
            return user.HashedPassword.Equals(hashed);
        }

        private LocalUser GetUser()
        {
            return _objectStore.Get<LocalUser>(UserStoreKey);
        }

        /// <summary>
        /// PBKDF2 (HMAC-SHA256) of the password, stored as "salt:hash" in base 64; a new random salt when none is given.
        /// </summary>
        private string HashPassword(string password, string salt = null)
        {
            if (salt == null)
            {
                byte[] saltBytes = new byte[SaltLength];
                using (var rng = RandomNumberGenerator.Create())
                    rng.GetBytes(saltBytes);
                salt = Convert.ToBase64String(saltBytes);
            }
            using (var pbkdf2 = new Rfc2898DeriveBytes(password, Convert.FromBase64String(salt), Iterations, HashAlgorithmName.SHA256))
                return salt + ":" + Convert.ToBase64String(pbkdf2.GetBytes(32));
        }
    }
}
