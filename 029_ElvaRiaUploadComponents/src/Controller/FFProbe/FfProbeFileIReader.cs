/*
 * Reads media metadata for local files by passing the file's path to the external probe program
 * through FfProbeMediaReader.Execuate and returning the parsed result. CanRead accepts only
 * file-scheme URIs whose path has an extension. Both Read overloads turn the URI into a local
 * path, check that the file exists, then run the probe. The probe program path starts as the
 * configured setting and is normally replaced through FfProbeFilePath by the master reader that
 * creates this one. Service lookups go to a container chained to the parent provider.
 */
using System;
using System.Linq;
using System.ComponentModel.Design;

namespace ElvaRia.Upload.Components.Controller.FFProbe {
    // Try to get media info from file
    // Use FfProbe.exe
    internal class FfProbeFileIReader : IDisposable, IServiceProvider, IFfProbeMediaReader {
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
                    // The flag is set in finally so the finalizer does not retry a container
                    // disposal that threw.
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
            string filePath = mediaUri.LocalPath;

            FfProbeResultContents content = FfProbeConstants.DefaultReadContent;
            return this.GetFfProbeResultFromFile(filePath, content);
        }

        FfProbeResult IFfProbeMediaReader.Read(Uri mediaUri, FfProbeResultContents content) {
            string filePath = mediaUri.LocalPath;

            return this.GetFfProbeResultFromFile(filePath, content);
        }
        #endregion

        #region Public properties
        public string FfProbeFilePath {
            get { return this.ffprobeFilePath; }
            set {
                if (this.ffprobeFilePath != value) {
                    // A relative value is resolved against the current working directory. A null
                    // value throws from GetFullPath unless the field is already null.
                    this.ffprobeFilePath = System.IO.Path.GetFullPath(value);
                }
            }
        }
        #endregion
 
        #region Constructor
        public FfProbeFileIReader(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            // Path.Combine with one part returns it unchanged, so this default is the setting
            // exactly as configured and may be relative.
            this.ffprobeFilePath = System.IO.Path.Combine(
                ElvaRia.Upload.Components.Properties.Settings.Default.FFProbeFilePath);
        }

        ~FfProbeFileIReader() {
            this.Dispose(false);
        }
        #endregion

        #region Private methods

        // Only check whether uri is a local file with an extension
        private bool CanReadMedia(Uri mediaUri) {
            if (mediaUri.Scheme == Uri.UriSchemeFile) {
                // HasExtension tests AbsolutePath, such as /C:/media/a.mp4. A file without an
                // extension is refused even if it exists.
                if (System.IO.Path.HasExtension(mediaUri.AbsolutePath)) {
                    return true;
                }
            }
            return false;
        }

        private FfProbeResult GetFfProbeResultFromFile(string filePath, FfProbeResultContents content) {
            // Checking here gives a FileNotFoundException naming the media file before any process
            // is started.
            if (!System.IO.File.Exists(filePath)) {
                throw new System.IO.FileNotFoundException("Could not find target file for FfProbe reading.", filePath);
            }

            string ffprobeFilePath = this.ffprobeFilePath;
            string mediaUrl = filePath;
            return FfProbeMediaReader.Execuate(ffprobeFilePath, content, mediaUrl);
        }
        #endregion
    }
}
