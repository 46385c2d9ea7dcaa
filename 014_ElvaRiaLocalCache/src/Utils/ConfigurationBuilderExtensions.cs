/*
 * Reads required settings from the configuration root and converts them with Convert.ChangeType; a
 * missing or blank value throws.
 */
using Microsoft.Extensions.Configuration;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.LocalCache.Utils
{
    public static class ConfigurationBuilderExtensions
    {
        public static T GetConfigValue<T>(this IConfigurationRoot config, string key)
        {
            var value = config[key];

            if(string.IsNullOrWhiteSpace(value))
            {
                throw new Exception("Missing config value");
            }

            return (T)Convert.ChangeType(value, typeof(T));
        }

        /// <summary>
        /// Splits the required string and drops blank parts without trimming: "a,, b" with ','
        /// yields "a" and " b". Conversion is deferred until the result is enumerated.
        /// </summary>
        public static IEnumerable<T> GetConfigValue<T>(this IConfigurationRoot config, string key,
            char separator)
        {
            var type = typeof(T);
            var value = GetConfigValue<string>(config, key);

            var split = value.Split(separator);

            return split.Where(p => !string.IsNullOrWhiteSpace(p)).Select(p => (T)Convert.ChangeType(p, type));
        }
    }
}
