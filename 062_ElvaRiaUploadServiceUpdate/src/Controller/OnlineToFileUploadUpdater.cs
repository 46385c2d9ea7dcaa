/*
 * Runs a fixed sequence of cleanup updaters that share one ServiceContainer. Update creates the
 * container if needed and builds LogFileCleaner, TemporaryFileCleaner and DeleteInvalidXmlFiles
 * through CreateService, which registers each one in the container. It runs them in that order,
 * disposes them, and in a finally block disposes and clears the container. Each updater gets a
 * child container parented on the shared one, so its service lookups fall back to the services
 * registered here.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload;

namespace ElvaRia.Upload.Service.Update.Controller
{
    class OnlineToFileUploadUpdater : ICvServiceProvider, IDisposable, IServiceProvider, IServiceUpdater
    {
        #region ICvServiceProvider 成员

        public ServiceContainer Services { get; set; }

        /// <summary>
        /// Gives null for a reference type T when nothing of that type is registered; GetService
        /// throws while Services is null.
        /// </summary>
        protected T GetServiceInType<T>()
        {
            return (T)this.GetService(typeof(T));
        }

        /// <summary>
        /// Get-or-add: an existing T in the container or its parent is reused; otherwise a new one
        /// is created and registered, so repeated calls within one Update return the same instance.
        /// </summary>
        protected T CreateService<T>() where T : new()
        {
            T instance = this.GetServiceInType<T>();
            if (instance == null)
            {
                instance = new T();
                this.Services.AddService(typeof(T), instance);
            }

            return instance;
        }

        protected void DisposeService<T>()
        {
            T instance = this.GetServiceInType<T>();
            if (instance is IDisposable)
            {
                ((IDisposable)instance).Dispose();
            }

            this.Services.RemoveService(typeof(T));
        }

        /// <summary>
        /// A container the caller assigned beforehand is kept and used, but DisposeServices at the
        /// end of Update disposes it as well.
        /// </summary>
        protected void CreateServices()
        {
            if (this.Services == null)
            {
                this.Services = new ServiceContainer();
            }
        }

        protected void DisposeServices()
        {
            if (this.Services != null)
            {
                this.Services.Dispose();
                this.Services = null;
            }
        }


        #endregion

        #region IDisposable 成员

        public bool Disposed { get; protected set; }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only marks the object as disposed; Update releases the container, not this method.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.Disposed)
            {
                this.Disposed = true;
            }
        }

        #endregion

        #region IServiceProvider 成员

        public object GetService(Type serviceType)
        {
            return this.Services.GetService(serviceType);
        }

        #endregion

        #region IServiceUpdater 成员

        public void Update()
        {
            try
            {
                // Must come first, because CreateUpdater registers each updater in Services and
                // would throw while Services is null.
                this.CreateServices();
                List<IServiceUpdater> updaterList = this.GetUpdaterList();
                this.PerformUpdate(updaterList);
                // Not reached when an updater throws: the exception skips the remaining updaters
                // and propagates, while the finally still releases the container.
                this.DisposeUpdaters(updaterList);
            }
            finally
            {
                this.DisposeServices();
            }
        }

        private List<IServiceUpdater> GetUpdaterList()
        {
            return new List<IServiceUpdater>()
            {
                this.CreateUpdater<LogFileCleaner>(),
                this.CreateUpdater<TemporaryFileCleaner>(),
                this.CreateUpdater<DeleteInvalidXmlFiles>(),
            };
        }

        private void PerformUpdate(List<IServiceUpdater> updaterList)
        {
            foreach (IServiceUpdater updater in updaterList)
            {
                updater.Update();
            }
        }

        private void DisposeUpdaters(List<IServiceUpdater> updaterList)
        {
            foreach (IServiceUpdater updater in updaterList)
            {
                if (updater is IDisposable)
                {
                    ((IDisposable)updater).Dispose();
                }
            }

            updaterList.Clear();
        }

        private T CreateUpdater<T>() where T : IServiceUpdater, new()
        {
            // Created through CreateService, so the updater is registered in the shared container
            // under its own type before it gets its child container.
            T updater = this.CreateService<T>();
            if (updater is ICvServiceProvider)
            {
                ((ICvServiceProvider)updater).Services = new ServiceContainer(this.Services);
            }

            return updater;
        }

        #endregion
    }
}
