/*
 * Typed wrapper over IServiceProvider.GetService. A missing service gives default(T), while a
 * registered object of another type makes the cast throw InvalidCastException.
 */
namespace ElvaRia.Upload.Components {
    using System;

    public static class IServiceProviderExtension {
        public static T GetService<T>(this IServiceProvider provider) {
            object result = provider.GetService(typeof(T));
            if (result == null)
                return default(T);
            return (T)result;
        }
    }
}
