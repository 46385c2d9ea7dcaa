using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    /// <summary>
    /// Local simple setting manager
    /// </summary>
    /// <remarks>
    /// Features:
    /// Interfaces supportted:
    /// disposable
    /// service provider
    /// simple setting manager
    /// </remarks>
    internal class LocalSimpleSettingManager : IDisposable, IServiceProvider, ISimpleSettingManager
    {
        #region private members variables and dtypes

        /// <value>
        /// Value indicates if the manager instance is disposed one. <see cref="Dispose(Boolean)"/> for release service sources.
        /// </value>
        private bool disposed;

        /// <value>
        /// Service container service this manangement instance. <seealso cref="GetService(Type)"/> for getting service objects.
        /// </value>
        private ServiceContainer services;

        #endregion

        #region ctor and dispose

        /// <summary>
        /// Destroys simple setting manager instance.
        /// </summary>
        /// <seealso cref="Dispose(bool)"/>
        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Diposes <see cref="LocalSimpleSettingManager"/> internal resources. 
        /// </summary>
        /// <param name="disposing"><c>True</c> explicit dispose call, otherwise <c>false</c>.</param>
        protected virtual void Dispose(bool disposing)
        {
            // Repeated Dispose calls do nothing after the first.
            if (!this.disposed)
            {
                try
                {
                    // release all services
                    // service container implements IDisposable interface
                    // which has already handle dispose issues then nothing needed in side the manager dispose implmentation
                    this.services.Dispose();
                }
                catch
                {
                    // prevent throwing the exceptions
                }

                // Set even if disposing the container threw, since that exception is swallowed.
                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Methods

        /// <summary>
        /// Gets service object through this manager.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region ISimpleSettingManager Methods

        /// <summary>
        /// Checks if the simple setting is enabled.
        /// </summary>
        bool ISimpleSettingManager.IsSimpleSettingEnabled()
        {
            // The flag is read afresh on every call; nothing is cached in this manager.
            return this.GetOrDefaultSimpleSettingEnableStatus();
        }

        /// <summary>
        /// Checks if the simple video uploading is enabled.
        /// </summary>
        bool ISimpleSettingManager.IsVideoUploadEnabled()
        {
            return this.GetOrDefaultVideoUploadEnabledStatus();
        }

        #endregion

        #region private helpers

        /// <summary>
        /// Initializes <see cref="LocalSimpleSettingManager"/> with service provider passed in.
        /// </summary>
        /// <param name="parentProvider">Parent service provider.</param>
        public LocalSimpleSettingManager(IServiceProvider parentProvider)
        {
            // initialization action
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Destruct <see cref="LocalSimpleSettingManager"/> instance. 
        /// This is indispensible since the component or any of its parents
        /// cannot find nor release the objects if the instance does not hold
        /// proper object handles.
        /// </summary>
        ~LocalSimpleSettingManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// Gets simple setting enabled status, default to be false.
        /// </summary>
        /// <returns></returns>
        private bool GetOrDefaultSimpleSettingEnableStatus()
        {
            // A SimpleSetting service must be reachable through the parent provider. It is looked
            // up on each call, so the current registration is read, and a missing service makes
            // the property access below throw.
            SimpleSetting setting = this.GetService<SimpleSetting>();
            // An unset value means disabled.
            return setting.IsSimpleSettingsEnabled.HasValue ? setting.IsSimpleSettingsEnabled.Value : false;
        }

        /// <summary>
        /// Gets video upload enabled status, default to be true.
        /// </summary>
        /// <returns></returns>
        private bool GetOrDefaultVideoUploadEnabledStatus()
        {
            SimpleSetting setting = this.GetService<SimpleSetting>();
            // An unset value means enabled, the opposite default to the simple setting flag.
            return setting.IsVideoUploadEnabled.HasValue ? setting.IsVideoUploadEnabled.Value : true;
        }

        #endregion
    }

    /// <summary>
    /// Factory for <see cref="ISimpleSettingManager"/> instances. 
    /// </summary>
    public static class SimpleSettingManagerFactory
    {
        /// <summary>
        /// Creates local simple setting manager instance.
        /// </summary>
        /// <param name="parentProvider">Service provider where the mananger will bound to.</param>
        /// <returns>Simple setting control instance.</returns>
        public static ISimpleSettingManager CreateLocalSimpleSettingManager(IServiceProvider parentProvider)
        {
            // Each call builds a separate manager with its own container over parentProvider. The
            // caller owns it, and the concrete type is IDisposable.
            return new LocalSimpleSettingManager(parentProvider);
        }
    }
}
