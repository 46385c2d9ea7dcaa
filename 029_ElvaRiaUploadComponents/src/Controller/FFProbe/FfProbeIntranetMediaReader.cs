/*
 * Reads media metadata for http and https addresses by giving the escaped address to the external
 * probe program, which streams the data itself. CanRead looks only at the scheme and at whether
 * the path has an extension. In the master reader's ordered list, this reader therefore takes web
 * addresses that the mp4 reader ahead of it turned down. Read without a content choice asks for
 * format data. The probe path is normally set by the master reader after construction.
 */
using System;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Components.Controller.FFProbe {
    internal class FfProbeIntranetMediaReader: IDisposable, IServiceProvider, IFfProbeMediaReader {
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
                    // The flag is set in finally so a disposal that threw is not retried from the
                    // finalizer.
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

        #region IMediaInfoReader Members
        bool IFfProbeMediaReader.CanRead(Uri mediaUri) {
            return this.CanReadMedia(mediaUri);
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri) {
            FfProbeResultContents content = FfProbeResultContents.Format;
            return this.GetFfProbeResultFromIntranet(mediaUri, content);
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri, FfProbeResultContents content) {
            return this.GetFfProbeResultFromIntranet(mediaUri, content);
        }
        #endregion

        #region Public properties
        public string FfProbeFilePath {
            get { return this.ffprobeFilePath; }
            set {
                if (this.ffprobeFilePath != value) {
                    this.ffprobeFilePath = System.IO.Path.GetFullPath(value);
                }
            }
        }
        #endregion
 
        #region Constructor
        public FfProbeIntranetMediaReader(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            // Path.Combine with a single part returns the configured setting as is, so the path
            // can be relative until FfProbeFilePath replaces it.
            this.ffprobeFilePath = System.IO.Path.Combine(
                ElvaRia.Upload.Components.Properties.Settings.Default.FFProbeFilePath);
        }

        ~FfProbeIntranetMediaReader() {
            this.Dispose(false);
        }
        #endregion

        #region Private methods

        // Only check whether url side is http or https
        private bool CanReadMedia(Uri mediaUri) {
            if (mediaUri.Scheme == Uri.UriSchemeHttp ||
                mediaUri.Scheme == Uri.UriSchemeHttps) {
                if (System.IO.Path.HasExtension(mediaUri.AbsolutePath)) {
                    return true;
                }
            }
            return false;
        }

        private FfProbeResult GetFfProbeResultFromIntranet(Uri mediaUri, FfProbeResultContents content) {
            // The probe fetches the address itself, so its network access decides whether reading
            // succeeds.
            return FfProbeMediaReader.Execuate(this.ffprobeFilePath, content, mediaUri.AbsoluteUri);
        }
        #endregion
   }
}
