using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Initializer;

namespace ElvaRia.LocalCache.Common.Config.User
{
    /// <summary>
    /// The user's settings as synced from the cloud: string values by key, kept in the object store
    /// and converted to the asked type when read.
    /// </summary>
    public class UserConfiguration : IUserConfiguration, IInitializable
    {
        private const string ConfigurationKey = "userconfiguration";
        private readonly IObjectStore _objectStore;
        private Dictionary<string, string> _values = new Dictionary<string, string>();

        public UserConfiguration(IObjectStore objectStore)
        {
            _objectStore = objectStore;
        }

        public bool IsInitialized { get; private set; }

        public Task InitializeAsync()
        {
            _values = _objectStore.HashGetMembers<string>(ConfigurationKey);
            IsInitialized = true;
            return Task.CompletedTask;
        }

        /// <summary>
        /// False when the key is missing or its value does not convert to T (invariant culture).
        /// </summary>
        public bool TryGet<T>(string key, out T value)
        {
            value = default(T);
            if (!GetValues().TryGetValue(key, out var raw))
                return false;
            try
            {
                var type = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
                if (type == typeof(TimeSpan))
                    value = (T)(object)TimeSpan.Parse(raw, CultureInfo.InvariantCulture);
                else if (type.IsEnum)
                    value = (T)Enum.Parse(type, raw, true);
                else
                    value = (T)Convert.ChangeType(raw, type, CultureInfo.InvariantCulture);
                return true;
            }
            catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException || e is ArgumentException)
            {
                return false;
            }
        }

        public bool ContainsKey(string key) => GetValues().ContainsKey(key);

        /// <summary>
        /// Replaces the whole configuration with the given items.
        /// </summary>
        public void Set(IEnumerable<KeyValuePair<string, string>> items)
        {
            var values = new Dictionary<string, string>();
            foreach (var item in items)
                values[item.Key] = item.Value;
            _objectStore.HashDelete(ConfigurationKey);
            foreach (var item in values)
                _objectStore.HashAdd(ConfigurationKey, item.Key, item.Value);
            _values = values;
            IsInitialized = true;
        }

        private Dictionary<string, string> GetValues()
        {
            if (!IsInitialized)
                InitializeAsync();
            return _values;
        }
    }
}
