using System;

namespace ElvaRia.Upload.Forms
{
    /// <summary>
    /// Typed service lookup for the controllers of this program, called as this.GetService&lt;T&gt;()
    /// or ServiceProviderExtension.GetService&lt;T&gt;(provider). Returns default(T) when the provider
    /// has no such service; a service of another type throws InvalidCastException.
    /// </summary>
    internal static class ServiceProviderExtension
    {
        public static T GetService<T>(this IServiceProvider provider)
        {
            object service = provider.GetService(typeof(T));
            if (service == null)
                return default(T);
            return (T)service;
        }
    }
}
