using System;

namespace ElvaRia.Wizard
{
    public static class ServiceProviderExtensions
    {
        /// <summary>
        /// The service registered for T, or null when the container has none.
        /// </summary>
        public static T GetService<T>(this IServiceProvider provider) where T : class
        {
            return provider.GetService(typeof(T)) as T;
        }

        /// <summary>
        /// The service registered for T; throws when the container has none.
        /// </summary>
        public static T GetRequiredService<T>(this IServiceProvider provider) where T : class
        {
            T service = provider.GetService<T>();
            if (service == null)
            {
                throw new InvalidOperationException(string.Format(Properties.Resources.MissingRequiredServiceText, typeof(T).FullName));
            }
            return service;
        }
    }
}
