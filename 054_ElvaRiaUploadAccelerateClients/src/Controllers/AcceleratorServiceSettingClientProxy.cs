/*
 * Builds a client for the accelerator setting service from a host address and gives it a teardown
 * that does not throw. The endpoint address is the AbsoluteUri that ServiceAddresses returns for
 * hostUri and the setting service path. The binding comes from ClientBindings under the
 * interface-style configuration name. A ServiceContainer chained to the caller's provider supplies
 * the ILogWriter used when aborting or closing fails.
 */
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.Clients.AcceleratorSettingService;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers {
    internal class AcceleratorServiceSettingClientProxy : AcceleratorSettingServiceClient, IDisposable, System.IServiceProvider {
        const string ENDPOINT_CONFIGURE_NAME = "IAcceleratorSettingService";
        const string ENDPOINT_SERVICE_PATH = "AcceleratorSettingService/";

        bool disposed;
        ServiceContainer services;

        #region IDisposable Members
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (!disposed) {
                // A faulted channel goes straight to Abort, because Close on a faulted WCF channel
                // throws instead of shutting it down.
                if (ChannelState.IsFaulted(this)) {
                    try {
                        Abort();
                    } catch (Exception ex) {
                        try {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(ex, null, "{0840346E-BDC3-4CEC-8A2C-EF5637032F9A}");
                        } catch { }
                    }
                } else {
                    try {
                        Close();
                    } catch (Exception ex) {
                        // Abort runs before logging so the channel is released even when Close
                        // failed partway. Each call has its own try so neither stops the other.
                        try {
                            Abort();
                        } catch { }
                        try {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(ex, null, "{62228C47-4DB4-476F-B9D8-23A7363556F9}");
                        } catch { }
                    }
                }

                try {
                    if (services != null)
                        services.Dispose();
                } catch { }

                // Set only after the whole teardown, so a repeated Dispose call does nothing.
                // Every step above swallows its errors, so this line is always reached.
                disposed = true;
            }
        }
        object IServiceProvider.GetService(Type serviceType) {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }
        #endregion




        /// <summary>
        /// The binding is built in code (ClientBindings); hostUri supplies the address.
        /// </summary>
        public AcceleratorServiceSettingClientProxy(IServiceProvider parentProvider, Uri hostUri)
            : base(ClientBindings.Create(ENDPOINT_CONFIGURE_NAME), new EndpointAddress(GetServicePath(hostUri))) {

            // Created after the base constructor has built the channel. Until then services is
            // null, which Dispose and GetService guard against.
            services = new ServiceContainer(parentProvider);
        }

        ~AcceleratorServiceSettingClientProxy() {
            Dispose(false);
        }

        static Uri GetServiceUri(Uri hostUri) {
            return ElvaRia.Upload.Accelerate.Services.ServiceAddresses.Get(hostUri, ENDPOINT_SERVICE_PATH);
        }

        static string GetServicePath(Uri hostUri) {
            Uri serviceUri = GetServiceUri(hostUri);
            return serviceUri.AbsoluteUri;
        }
    }
}
