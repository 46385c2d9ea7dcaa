/*
 * Serializes objects to JSON with camelCase property names and ISO 8601 dates, using one shared
 * settings instance for every call.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace ElvaRia.LocalCache.Web.Utils
{
    public static class JsonHelper
    {
        private static readonly JsonSerializerSettings SerializerSettings = new JsonSerializerSettings
        {
            ContractResolver = new CamelCasePropertyNamesContractResolver(),
            DateFormatHandling = DateFormatHandling.IsoDateFormat
        };

        public static string ToJson(object obj)
        {
            // For example, MachineName on EnvironmentResponse is written as "machineName".
            return JsonConvert.SerializeObject(obj, SerializerSettings);
        }
    }
}
