/*
 * Runs the service update. Update fills a ServiceContainer with library server info and the crypto
 * and network helpers, then gives each child updater its own container whose parent is that shared
 * one, so children resolve shared services without owning them. It runs the children in order,
 * disposes them, and in a finally block disposes the shared container. DisposeServices sets
 * Services back to null, so the next Update builds a new container.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;

using ElvaRia.Upload.Components;	 // ICvServiceProvider
using ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Service.Update.Controller
{
	public class ServiceUpdater : ICvServiceProvider, IDisposable, IServiceProvider, IServiceUpdater
	{
		public ServiceContainer Services { get; set; }

		private T GetServiceInType<T>()
		{
			// return null if no service of specified type found
			return (T)GetService(typeof(T));
		}

		/// <summary>
		/// Returns the registered instance of T or creates and registers one, so repeated calls
		/// share a single instance.
		/// </summary>
		private T CreateService<T>() where T : new() // create a service for this service updater
		{
			T service = GetServiceInType<T>();
			if (service == null)
			{
				service = new T();
				Services.AddService(typeof(T), service);
			}
			return service;
		}

		/// <summary>
		/// Disposes the registered T if it is disposable, then unregisters the type.
		/// </summary>
		private void DisposeService<T>()
		{
			T service = GetServiceInType<T>();
			if (service is IDisposable)
			{
				IDisposable tmp = (IDisposable)service;
				tmp.Dispose();
			}
			Services.RemoveService(typeof(T));
		}

		/// <summary>
		/// Create required services when doing active upload.
		/// </summary>
		private void CreateServices()
		{
			// AddService throws when a type is already registered, so the three registrations
			// below expect a container without them; the nulling in DisposeServices provides that
			// between runs.
			if (Services == null)
			{
				Services = new ServiceContainer();
			}

			// LibraryServerInfo reads its paths in its constructor, so they are fetched once per
			// Update.
			Services.AddService(typeof(ILibraryInfo), new LibraryServerInfo());  
			Services.AddService(typeof(ElvaRiaPackageUtil.CvCrypto), new ElvaRiaPackageUtil.CvCrypto());
			Services.AddService(typeof(ElvaRiaPackageUtil.CvNetEx), new ElvaRiaPackageUtil.CvNetEx());
		}


		private void DisposeServices()
		{
			if (Services != null)
			{
				Services.Dispose();
				Services = null;
			}
		}

		#region IDisposable Members

		public bool Disposed { get; protected set; }

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Dispose all service
		/// </summary>
		/// <param name="disposing"></param>
		protected virtual void Dispose(bool disposing)
		{
			// The flag makes repeated Dispose calls harmless.
			if (!this.Disposed)
			{
				DisposeServices();

				this.Disposed = true;
			}
		}

		#endregion

		#region IServiceProvider Members

		/// <summary>
		/// Delegates to Services, so it only resolves anything while a container is set, as during
		/// Update.
		/// </summary>
		public object GetService(Type serviceType)
		{
			return Services.GetService(serviceType);
		}

		#endregion


        #region IServiceUpdater Members

        public void Update()
        {
            try
            {
                CreateServices();
                List<IServiceUpdater> updaterList = null;

                updaterList = GetUpdaterList();
                PerformUpdate(updaterList);
                // An exception from an updater skips this call but still reaches DisposeServices
                // in the finally block.
                DisposeUpdaters(updaterList);
            }
            finally
            {
                DisposeServices();
            }
        }

        private List<IServiceUpdater> GetUpdaterList()
        {
            //create default updaters
            return new List<IServiceUpdater>()
			{
				CreateUpdateService<OnlineToFileUploadUpdater>()
			};
        }

        /// <summary>
        /// Each updater gets a child container parented to Services, so its lookups fall back to
        /// the shared services.
        /// </summary>
        private T CreateUpdateService<T>()
            where T : IServiceUpdater, ICvServiceProvider, new()
        {
            T updater = new T();
            updater.Services = new ServiceContainer(Services);
            return updater;
        }

        /// <summary>
        /// Updaters run one after another in list order; the first exception stops the rest.
        /// </summary>
        private void PerformUpdate(List<IServiceUpdater> updaterList)
        {
            foreach (IServiceUpdater v in updaterList)
            {
                v.Update();
            }
        }

        private void DisposeUpdaters(List<IServiceUpdater> updaterList)
        {
            foreach (IServiceUpdater v in updaterList)
            {
                if (v is IDisposable)
                    ((IDisposable)v).Dispose();
            }
            updaterList.Clear();
        }

        #endregion
    }
}
