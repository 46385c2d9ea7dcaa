/*
 * Registers TImplementation as the singleton for TService, optionally through a factory, and in
 * the same call adds TService to the given Initializer. The IInitializable constraint limits this
 * to implementations of that interface. The Initializer receives the service type, not the
 * implementation type.
 */
using Microsoft.Extensions.DependencyInjection;

namespace ElvaRia.LocalCache.Common.Initializer
{
    public static class ServiceCollectionExtensions
    {
        public static void AddInitializableSingleton<TService, TImplementation>(this IServiceCollection serviceCollection, Initializer initializer) 
            where TService : class 
            where TImplementation : class, TService, IInitializable
        {
            serviceCollection.AddSingleton<TService, TImplementation>();
            initializer.Add<TService>();
        }
        
        public static void AddInitializableSingleton<TService, TImplementation>(this IServiceCollection serviceCollection, Initializer initializer, 
            System.Func<System.IServiceProvider, TImplementation> implementationFactory) where TService : class where TImplementation : class, TService, IInitializable
        {
            serviceCollection.AddSingleton<TService, TImplementation>(implementationFactory);
            initializer.Add<TService>();
        }
    }
}
