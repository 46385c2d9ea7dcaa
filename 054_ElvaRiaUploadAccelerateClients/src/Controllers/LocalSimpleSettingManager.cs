/*
 * Answers whether simple settings and video upload are enabled by reading a SimpleSetting service
 * through a ServiceContainer chained to the parent provider. Each flag is nullable, so an unset
 * value falls back to a fixed default: false for simple settings, true for video upload. Dispose
 * and the finalizer both go through Dispose(bool), which disposes the container at most once.
 */
using ElvaRia.Upload.Components;
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    class LocalSimpleSettingManager : IDisposable, IServiceProvider, ISimpleSettingManager
    {
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        protected virtual void Dispose(bool disposing)
        {
            // The disposed flag makes a repeated Dispose call, including one from the finalizer,
            // skip the container.
            if (!this.disposed)
            {
                // Any exception from disposing the container is swallowed, so disposed is still
                // set.
                try { this.services.Dispose(); }
                catch { }
                this.disposed = true;
            }
        }
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }
        bool ISimpleSettingManager.IsSimpleSettingEnabled()
        {
            return GetOrDefaultSimpleSettingEnableStatus();
        }
        bool ISimpleSettingManager.IsVideoUploadEnabled()
        {
            return GetOrDefaultVideoUploadEnabledStatus();
        }
        private bool disposed;
        private ServiceContainer services;

        public LocalSimpleSettingManager(IServiceProvider parentProvider)
        {
            // Services the container cannot supply are looked up in parentProvider.
            this.services = new ServiceContainer(parentProvider);
        }
        ~LocalSimpleSettingManager()
        {
            Dispose(false);
        }
        private bool GetOrDefaultSimpleSettingEnableStatus()
        {
            var simpleSetting = this.GetService<SimpleSetting>();
            // When the flag is unset, simple settings count as off.
            if (simpleSetting.IsSimpleSettingsEnabled != null)
            {
                return (bool)simpleSetting.IsSimpleSettingsEnabled;
            }
            return false;
        }
        private bool GetOrDefaultVideoUploadEnabledStatus()
        {
            var simpleSetting = this.GetService<SimpleSetting>();
            // When the flag is unset, video upload counts as on.
            if (simpleSetting.IsVideoUploadEnabled != null)
            {
                return (bool)simpleSetting.IsVideoUploadEnabled;
            }
            return true;
        }
    }
}
