/*
 * Subclasses use a lazily built ServiceContainer to get, create once and dispose services keyed by
 * their type. CreateServices must run before any lookup, because GetService reads Services
 * directly. Dispose only records that it ran.
 */
using System;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Components
{
    public class CvServiceProvider : ICvServiceProvider
    {
        public ServiceContainer Services { get; set; }

        protected T GetServiceInType<T>()
        {
            return (T)GetService(typeof(T));
        }

        /// <summary>
        /// Returns the registered instance if there is one. Otherwise it builds one with the
        /// parameterless constructor and registers it, so repeated calls share one instance.
        /// </summary>
        protected T CreateService<T>() where T : new()
        {
            var service = GetServiceInType<T>();

            if (service == null)
            {
                service = new T();
                Services.AddService(typeof(T), service);
            }

            return service;
        }

        /// <summary>
        /// Calls Dispose only on instances that implement IDisposable, but removes any registration
        /// it finds.
        /// </summary>
        protected void DisposeService<T>()
        {
            var service = GetServiceInType<T>();
            if (service != null)
            {
                if (service is IDisposable)
                {
                    ((IDisposable)service).Dispose();
                }

                Services.RemoveService(typeof(T));
            }
        }

        protected virtual void CreateServices()
        {
            // Keeps an existing container, so a second call does not lose registered services.
            if (Services == null)
            {
                Services = new ServiceContainer();
            }
        }

        protected virtual void DisposeServices()
        {
            if (Services != null)
            {
                Services.Dispose();
                // Cleared so that a later CreateServices builds a fresh container.
                Services = null;
            }
        }

        public object GetService(Type serviceType)
        {
            return Services.GetService(serviceType);
        }

        public bool Disposed { get; protected set; }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!Disposed)
            {
                Disposed = true;
            }
        }
    }
}
