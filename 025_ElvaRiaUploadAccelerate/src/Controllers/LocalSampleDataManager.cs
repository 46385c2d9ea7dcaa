/*
 * Serves two sample videos, one AVI and one WMV, embedded as manifest resources in the executing
 * assembly. Each call opens a new stream that the caller must dispose.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using System.Reflection;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    class LocalSampleDataManager : IDisposable, IServiceProvider, ElvaRia.Upload.Accelerate.ISampleDataManager
    {
        bool disposed;
        ServiceContainer services;

        /// <summary>
        /// Manifest resource names, fixed in the constructor; they must match the embedded resource
        /// names exactly, including case and namespace prefix.
        /// </summary>
        string aviFileUrl;
        string wmvFileUrl;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            try
            {
                services.Dispose();
            }
            catch
            {
            }

            disposed = true;
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        #endregion

        #region ISampleDataManager Members

        /// <summary>
        /// Returns null when no resource has that name, since GetManifestResourceStream does not
        /// throw for a missing resource.
        /// </summary>
        Stream ISampleDataManager.GetAviDataSample()
        {
            return GetResourceStream(aviFileUrl);
        }

        Stream ISampleDataManager.GetWmvDataSample()
        {
            return GetResourceStream(wmvFileUrl);
        }
	    
        #endregion

        public LocalSampleDataManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            aviFileUrl = "ElvaRia.Upload.Accelerate.Resources.Videos.SampleAvi.avi";
            wmvFileUrl = "ElvaRia.Upload.Accelerate.Resources.Videos.SampleWmv.wmv";
        }

        ~LocalSampleDataManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// Looks only in the assembly containing this class, so the sample resources must be
        /// embedded in it.
        /// </summary>
        Stream GetResourceStream(string url)
        {
            Assembly asmb = Assembly.GetExecutingAssembly();
            return asmb.GetManifestResourceStream(url);
        }
    }
}
