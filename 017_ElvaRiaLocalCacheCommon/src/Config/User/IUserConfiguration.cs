/*
 * User settings contract: typed lookup by key, a key existence check, and bulk setting from string
 * pairs.
 */
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Common.Config.User
{
    public interface IUserConfiguration
    {
        bool TryGet<T>(string key, out T value);

        bool ContainsKey(string key);

        void Set(IEnumerable<KeyValuePair<string, string>> items);
    }
}
