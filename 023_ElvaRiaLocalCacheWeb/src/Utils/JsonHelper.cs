/*
 * Serializes objects to JSON with one shared settings instance: camel-case property names and ISO
 * dates. For example, Heading becomes heading.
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
            return JsonConvert.SerializeObject(obj, SerializerSettings);
        }
    }
}
