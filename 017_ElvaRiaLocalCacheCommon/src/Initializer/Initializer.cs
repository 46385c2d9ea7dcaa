using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;

namespace ElvaRia.LocalCache.Common.Initializer
{
    /// <summary>
    /// Remembers the services to initialize at start, in registration order.
    /// </summary>
    public class Initializer
    {
        private readonly List<Type> _services = new List<Type>();

        public void Add<TService>()
        {
            if (!_services.Contains(typeof(TService)))
                _services.Add(typeof(TService));
        }

        /// <summary>
        /// Resolves each service and awaits its InitializeAsync, unless it is already initialized.
        /// </summary>
        public async Task InitializeAllAsync(IServiceProvider serviceProvider)
        {
            foreach (var type in _services)
            {
                if (serviceProvider.GetRequiredService(type) is IInitializable initializable && !initializable.IsInitialized)
                    await initializable.InitializeAsync().ConfigureAwait(false);
            }
        }
    }
}
