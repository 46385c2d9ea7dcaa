using System.Collections.Generic;

namespace ElvaRia.Components.CommonFolder
{
    internal static class DictionaryExtension
    {
        /// <summary>
        /// The value under the key, or default(TValue) when the key is absent.
        /// </summary>
        public static TValue GetValueOrDefault<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key)
        {
            TValue value;
            return dictionary.TryGetValue(key, out value) ? value : default(TValue);
        }
    }
}
