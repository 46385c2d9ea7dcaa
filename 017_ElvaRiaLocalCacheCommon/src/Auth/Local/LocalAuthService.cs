using System;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Hashing;

namespace ElvaRia.LocalCache.Common.Auth.Local
{
    public class LocalAuthService : ILocalAuthService
    {
        private readonly IObjectStore _objectStore;
        private readonly IHashGenerator _hashGenerator;
        private const string UserStoreKey = "localuser";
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
            if (!user.Username.Equals(username))
                return false;
            string hashed = HashPassword(password);
            return user.HashedPassword.Equals(hashed);
        }

        private LocalUser GetUser()
        {
            return _objectStore.Get<LocalUser>(UserStoreKey);
        }

        private string HashPassword(string password)
        {
            return _hashGenerator.Hash(password);
        }
    }
}
