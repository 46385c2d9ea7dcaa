/*
 * Typed service lookup: a null service gives default(T), while a service of another type throws on
 * the cast.
 */
namespace ElvaRia.Data.Local
{
    using System;

    internal static class IServiceProviderExtension
    {
        public static T GetService<T>(this IServiceProvider provider)
        {
            var service = provider.GetService(typeof(T));
            if (service == null)
                return default(T);
            return (T)service;
        }
    }
}
