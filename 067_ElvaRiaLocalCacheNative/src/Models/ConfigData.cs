/*
 * Plain holder for the five strings that InternalResources loads from the native library and
 * caches.
 */
namespace ElvaRia.LocalCache.Native.Models
{
    public class ConfigData
    {
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public string ClientIdOnline { get; set; }
        public string ClientSecretOnline { get; set; }
        public string SslCertPassword { get; set; }
    }
}
