using System;

namespace ElvaRia.Library.DownloadService.Host
{
    internal static class IServiceProviderExtension
    {
        /// <summary>
        /// The provider's service of type T, or default(T) when it has none.
        /// </summary>
        public static T GetService<T>(this IServiceProvider provider)
        {
            var service = provider.GetService(typeof(T));
            if (service == null)
                return default(T);
            return (T)service;
        }
    }
}
