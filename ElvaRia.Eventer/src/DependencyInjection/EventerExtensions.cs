using System;
using System.Reflection;
using ElvaRia.Eventer.Handler;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.DependencyInjection.Extensions;

namespace ElvaRia.Eventer.DependencyInjection
{
    public static class EventerExtensions
    {
        /// <summary>Registers the event bus: one EventHandlerRegistry for the container.</summary>
        public static IServiceCollection AddEventer(this IServiceCollection services)
        {
            services.TryAddSingleton<EventHandlerRegistry>();
            return services;
        }

        /// <summary>Records the event handlers of an assembly in the container's EventHandlerRegistry (AddEventer must have run).</summary>
        public static void ScanForHandlers(this IServiceProvider services, Assembly assembly)
        {
            services.GetRequiredService<EventHandlerRegistry>().AddHandlers(assembly);
        }
    }
}
