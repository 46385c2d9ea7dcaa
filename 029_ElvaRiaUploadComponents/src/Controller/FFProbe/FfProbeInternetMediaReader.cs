/*
 * Reads media metadata for http and https addresses by handing the full address straight to the
 * external probe program, which fetches the stream itself. CanRead accepts an address only when
 * the system default proxy is absent or bypassed for it and the path has an extension. The probe
 * program path comes from the configured setting and can be replaced through FfProbeFilePath.
 * Service lookups go to a container chained to the parent provider.
 */
using System;
using System.Linq;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Components.Controller.FFProbe {
    // Try to get media info from internet source when no web proxy is configured
    // Internet solution is via FfProbe.exe and Http streaming
    internal class FfProbeInternetMediaReader : IDisposable, IServiceProvider, IFfProbeMediaReader {
        #region Private fields
        private bool disposed = false;
        private ServiceContainer services;
        private string ffprobeFilePath;
        #endregion

        #region Public methods
        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (!this.disposed) {
                try {
                    this.services.Dispose();
                } catch {
                    /* ignore */
                } finally {
                    // Setting the flag in finally keeps the finalizer from retrying a disposal
                    // that threw.
                    this.disposed = true;
                }
            }
        }
        #endregion
 
        #region IServiceProvider Members
        object IServiceProvider.GetService(Type serviceType) {
            if (this.services != null) {
                return this.services.GetService(serviceType);
            }
            return null;
        }
        #endregion

        #region IFfProbeMediaReader Members
        bool IFfProbeMediaReader.CanRead(Uri mediaUri) {
            return this.CanReadMedia(mediaUri);
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri) {
            // When the caller gives no content choice, only container format data is requested.
            FfProbeResultContents content = FfProbeResultContents.Format;
            return this.GetFfProbeResultFromInternet(mediaUri, content);
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri, FfProbeResultContents content) {
            return this.GetFfProbeResultFromInternet(mediaUri, content);
        }
        #endregion

        #region Public properties
        public string FfProbeFilePath {
            get { return this.ffprobeFilePath; }
            set {
                if (this.ffprobeFilePath != value) {
                    // GetFullPath resolves a relative value against the current working directory.
                    this.ffprobeFilePath = System.IO.Path.GetFullPath(value);
                }
            }
        }
        #endregion

        #region Constructor
        public FfProbeInternetMediaReader(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            // One-part Path.Combine returns the setting unchanged, so this default may stay
            // relative until FfProbeFilePath is set.
            this.ffprobeFilePath = System.IO.Path.Combine(
                ElvaRia.Upload.Components.Properties.Settings.Default.FFProbeFilePath);
        }

        ~FfProbeInternetMediaReader() {
            this.Dispose(false);
        }
        #endregion

        #region Private methods
        // Only check whether url side is http or https, and no web proxy is present
        private bool CanReadMedia(Uri mediaUri) {
            // Refuses whenever a proxy would be used for this address, because the probe program is started with
            // only the address and no proxy settings.
            System.Net.IWebProxy proxy = System.Net.WebRequest.DefaultWebProxy;
            // A null default proxy is treated as a direct connection, so the address is not
            // refused at this step.
            if (proxy != null && !proxy.IsBypassed(mediaUri)) {
                return false;
            }

            if (mediaUri.Scheme == Uri.UriSchemeHttp ||
                mediaUri.Scheme == Uri.UriSchemeHttps) {
                if (System.IO.Path.HasExtension(mediaUri.AbsolutePath)) {
                    return true;
                }
            }
            return false;
        }

        private FfProbeResult GetFfProbeResultFromInternet(Uri mediaUri, FfProbeResultContents content) {
            // AbsoluteUri is the escaped full address, query included, so the probe gets the same
            // URL string that the URI holds.
            return FfProbeMediaReader.Execuate(this.ffprobeFilePath, content, mediaUri.AbsoluteUri);
        }
        #endregion
    }
}
