namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using ElvaRia.Library.DownloadService.Client.General;
    using ElvaRia.Upload.Components;

    /// <summary>
    /// WCF client for the general download service. It uses a net.tcp binding without security,
    /// built in code, and its address is derived from the host URI. It is also
    /// a service provider, so failures while closing can be logged through an IWriter found in the
    /// parent provider.
    /// </summary>
    internal class GeneralDownloadServiceClientProxy : DownloadServiceClient, IDisposable, IServiceProvider
    {
        private bool disposed;
        private System.ComponentModel.Design.ServiceContainer services;
        private const string ENDPOINT_CONFIGURE_NAME = "GeneralDownloadService";
        private const string ENDPOINT_SERVICE_PATH = "DownloadService/General/";

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Close on a faulted channel throws, so a faulted channel is aborted. Close on
                    // any other state lets pending work finish first.
                    if (this.State == CommunicationState.Faulted)
                    {
                        this.Abort();
                    }
                    else
                    {
                        this.Close();
                    }
                }
                catch (Exception ex)
                {
                    try
                    {
                        this.Abort();
                    }
                    catch { }

                    // Logging is wrapped too, because the writer lookup or the write itself may
                    // fail, and nothing may escape Dispose.
                    try
                    {
                        // quit silently
                        this.GetService<IWriter>().Write(ex, null, "{A3292452-6EE6-4C38-AE8B-C4504F19C2D2}");
                    }
                    catch { }
                }

                try
                {
                    this.services.Dispose();
                }
                catch { }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        /// <summary>
        /// The address is built by static helpers because it has to be ready before the base
        /// constructor runs, and no instance state exists at that point.
        /// </summary>
        public GeneralDownloadServiceClientProxy(IServiceProvider parentProvider, Uri hostUri) :
            base(new NetTcpBinding(SecurityMode.None) { MaxReceivedMessageSize = 4194304, MaxBufferSize = 4194304 }, new EndpointAddress(GetServicePath(hostUri)))
        {
            this.services =
                   new System.ComponentModel.Design.ServiceContainer(parentProvider);


        }

        /// <summary>
        /// Mono reports a refused connection while creating the channel as a SocketException; .NET
        /// reports it as the EndpointNotFoundException that the callers handle.
        /// </summary>
        protected override IDownloadService CreateChannel()
        {
            try { return base.CreateChannel(); }
            catch (System.Net.Sockets.SocketException ex) { throw new EndpointNotFoundException(ex.Message, ex); }
        }

        /// <summary>
        /// Destructor.
        /// </summary>
        ~GeneralDownloadServiceClientProxy()
        {
            this.Dispose(false);
        }

        private static Uri GetServiceUri(Uri hostUri)
        {
            return new Uri(hostUri, ENDPOINT_SERVICE_PATH);
        }

        private static string GetServicePath(Uri hostUri)
        {
            return GetServiceUri(hostUri).AbsoluteUri;
        }
    }
}
