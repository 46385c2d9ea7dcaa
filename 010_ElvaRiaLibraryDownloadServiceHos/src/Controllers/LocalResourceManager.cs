/*
 * Caches remote cover images as local files so callers can read them as streams or look up their
 * paths. A lookup first checks the Uri-to-path map under the lock. On a miss, DownloadResource
 * sends a GET through the current proxy and streams the body into a new GUID-named .jpg file. The
 * path is recorded only if that file is non-empty. Downloads run outside the lock, so lookups on
 * other threads are not held up by network time, and disposal deletes the cover image directory
 * and the service container.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Net;
using System.ComponentModel.Design;
using ElvaRia.Common.Extensions;
using ElvaRia.Upload.Components.Net;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Keeps downloaded cover images as files under
    /// CommonApplicationData\ElvaRia\PushTo\CoverImages. _localResources maps each Uri to its
    /// local file and is guarded by _accessLock.
    /// </summary>
    internal class LocalResourceManager : IDisposable, IServiceProvider, IResourceManager
    {
        /// <summary>
        /// The StreamReadTimeout setting is multiplied by 10000 ticks, so it is read as
        /// milliseconds: a setting of 5000 allows five seconds of reads that return no data.
        /// </summary>
        private static readonly TimeSpan BUFFER_READ_TIME_OUT = new TimeSpan(10000L * Properties.Settings.Default.StreamReadTimeout);
        /// <summary>
        /// Each read in both SaveData overloads uses a 64 KB buffer.
        /// </summary>
        private const int BUFFER_SIZE = 65536;
        private bool disposed = false;
        private const string RESOURCE_DIR_PATH = "ElvaRia\\PushTo\\CoverImages";

        /// <summary>
        /// Guards every read and write of _localResources; file I/O and downloads happen outside
        /// it.
        /// </summary>
        private object _accessLock;
        private string _resourceDirPath = null;
        private Dictionary<Uri, string> _localResources;

        /// <summary>
        /// Child container over the parent provider; it answers GetService and the
        /// GetService&lt;IWriter&gt; call used for error logging.
        /// </summary>
        private ServiceContainer services;

        #region Implementation of IDisposable

        ~LocalResourceManager()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The finalizer and Dispose run the same cleanup. Each step swallows its own exceptions,
        /// so a failed delete still lets the container be disposed, and the flag stops a second
        /// call from repeating the work.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    // Removes the resource directory and every downloaded file, so paths still
                    // held in _localResources no longer exist afterwards.
                    DeleteAllFiles(_resourceDirPath);
                }
                catch { }

                try
                {
                    services.Dispose();
                }
                catch { }

                disposed = true;
            }
        }

        #endregion

        #region Implementation of IServiceProvider

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        #endregion

        public LocalResourceManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            _accessLock = new object();
            _localResources = new Dictionary<Uri, string>();
            _resourceDirPath = GetResourceDirPath();
        }

        /// <summary>
        /// Combines CommonApplicationData with the relative path and creates the directory if it is
        /// absent; the constructor calls this once.
        /// </summary>
        private string GetResourceDirPath()
        {
            string tmpDirPath = System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                RESOURCE_DIR_PATH);

            if (!Directory.Exists(tmpDirPath))
                Directory.CreateDirectory(tmpDirPath);

            return tmpDirPath;
        }

        private FileStream CreateFileStream(string filePath)
        {
            // Read access with FileShare.Read lets several callers open the same cached image at
            // once.
            return new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
        }

        /// <summary>
        /// Returns null instead of throwing when the recorded file no longer exists.
        /// </summary>
        private FileStream GetResourceFileStream(string filePath)
        {
            if (File.Exists(filePath))
            {
                return CreateFileStream(filePath);
            }
            return null;
        }

        /// <summary>
        /// Returns the full path of the saved file, or null when the download throws or leaves a
        /// missing or empty file; a partial file from a failed attempt is deleted.
        /// </summary>
        private string DownloadResource(Uri resourceUri)
        {
            string fullPath = null;

            try
            {
                // Checked again on every download because the directory can be deleted after the
                // constructor created it, for example by Dispose.
                if (!Directory.Exists(_resourceDirPath))
                    Directory.CreateDirectory(_resourceDirPath);

                // A fresh GUID per download means repeated downloads of the same Uri never
                // overwrite each other's files; the extension is .jpg whatever the response holds.
                string fileName = string.Format("{0}.jpg", Guid.NewGuid().ToString());
                fullPath = Path.Combine(_resourceDirPath, fileName);

                SaveResourceData(resourceUri, fullPath);

                // Checking
                FileInfo fi = new FileInfo(fullPath);
                // A zero-length file counts as a failure, so the caller gets null and nothing is
                // recorded.
                if (!fi.Exists || fi.Length <= 0L)
                    fullPath = null;
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, string.Format("An error occurred when downloading the cover image from {0}", resourceUri.AbsoluteUri), "{8AA676C4-9EE7-4662-AABC-FA330C53DDBF}");
                // Deletes if any part failed
                try
                {
                    if (File.Exists(fullPath))
                        File.Delete(fullPath);
                }
                catch { }
                fullPath = null;
            }

            return fullPath;
        }

        private void SaveResourceData(Uri resourceUri, string filePath)
        {
            // Proxy settings are read on every request, not once at construction.
            IWebProxy proxy = ProxyUtil.GetCurrentProxySettings();

            var resp = WebRequestUtil.CreateRequest(resourceUri.AbsoluteUri, "GET", proxy).GetResponse() as HttpWebResponse;
            // A response that is not an HttpWebResponse writes no file, and DownloadResource then
            // reports null.
            if (resp != null)
            {
                long iSize = resp.ContentLength;

                using (Stream downloadStream = resp.GetResponseStream())
                using (FileStream fileStream = new FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None))
                {
                    // A positive Content-Length selects the bounded copy with its stall timeout;
                    // an unknown length (-1) or 0 copies until the stream ends.
                    if (iSize > 0L)
                        SaveData(downloadStream, fileStream, iSize);
                    else
                        SaveData(downloadStream, fileStream);
                }
            }
        }

        /// <summary>
        /// Copies until Read returns 0, the end-of-stream signal; no length limit or timeout
        /// applies here.
        /// </summary>
        private void SaveData(Stream source, Stream destination)
        {
            byte[] buf = new byte[BUFFER_SIZE];
            long save = 0L;
            int size = source.Read(buf, 0, BUFFER_SIZE);
            while (size > 0)
            {
                int readSize = size;
                destination.Write(buf, 0, readSize);
                save += readSize;

                size = source.Read(buf, 0, BUFFER_SIZE);
            }

            destination.Flush();
        }

        /// <summary>
        /// Copies exactly size bytes and trims the last chunk if the source sends more. With size
        /// 100000, the first 65536-byte read is written whole and a second 65536-byte read is cut
        /// to 34464.
        /// </summary>
        private void SaveData(Stream source, Stream destination, long size)
        {
            byte[] buf = new byte[BUFFER_SIZE];
            long save = 0L;
            DateTime? lastReadTime = null;
            int read = source.Read(buf, 0, BUFFER_SIZE);
            while (save < size)
            {
                if (read > 0)
                {
                    int canSave = read;
                    if (canSave > (size - save))
                        canSave = (int)(size - save);

                    destination.Write(buf, 0, canSave);
                    save += canSave;
                }

                read = source.Read(buf, 0, BUFFER_SIZE);
                // An empty read starts the stall clock. If reads keep returning nothing past
                // BUFFER_READ_TIME_OUT, this throws, and DownloadResource turns that into a
                // deleted file and null.
                if (read <= 0)
                {
                    var now = DateTime.UtcNow;
                    if (!lastReadTime.HasValue)
                        lastReadTime = now;
                    else if ((lastReadTime.Value + BUFFER_READ_TIME_OUT) < now)
                    {
                        // time out
                        if (size <= 0L)
                            break;
                        else
                            throw new Exception("unable to get data from source.");
                    }
                }
                else
                {
                    // Any data resets the clock, so the timeout measures continuous silence, not
                    // total download time.
                    lastReadTime = null;
                }
            }

            destination.Flush();
        }

        // Deletes any files within a directory
        // Currently only used to delete files under the temp
        // directory on exit
        private void DeleteAllFiles(string dirPath)
        {
            // Deletes recursively, removing the directory itself as well as its files.
            Directory.Delete(dirPath, true);
        }
        #region Implementation of IResourceManager

        /// <summary>
        /// Returns an open read stream that the caller must dispose. It downloads first when the
        /// Uri is unknown or its recorded file is gone, and returns null when the download fails.
        /// </summary>
        Stream IResourceManager.GetResourceStream(Uri resourceUri)
        {
            string localFilePath = null;
            bool bExist = false;
            lock (_accessLock)
            {
                bExist = _localResources.TryGetValue(resourceUri, out localFilePath);
            }

            if (bExist && !string.IsNullOrWhiteSpace(localFilePath) && File.Exists(localFilePath))
            {
                return GetResourceFileStream(localFilePath);
            }

            // Runs without the lock, so two threads that miss on the same Uri may each download
            // it; the later one's path replaces the earlier entry.
            localFilePath = DownloadResource(resourceUri);
            if (!string.IsNullOrWhiteSpace(localFilePath))
            {
                lock (_accessLock)
                {
                    if (!_localResources.ContainsKey(resourceUri))
                    {
                        _localResources.Add(resourceUri, localFilePath);
                    }
                    else
                    {
                        _localResources[resourceUri] = localFilePath;
                    }
                }

                return GetResourceFileStream(localFilePath);
            }

            return null;
        }

        /// <summary>
        /// Pre-fetches without returning a stream. An existing entry is kept even if its file is
        /// missing, and a path added by another thread during the download is not replaced.
        /// </summary>
        void IResourceManager.DownloadResourceStream(Uri resourceUri)
        {
            if (resourceUri == null)
                return;

            bool pathExist = false;
            lock (_accessLock)
            {
                pathExist = _localResources.ContainsKey(resourceUri);
            }

            if (pathExist)
                return;

            var localFilePath = DownloadResource(resourceUri);
            if (!string.IsNullOrWhiteSpace(localFilePath))
            {
                lock (_accessLock)
                {
                    if (!_localResources.ContainsKey(resourceUri))
                        _localResources.Add(resourceUri, localFilePath);
                }
            }
        }

        /// <summary>
        /// Returns only the recorded path, or null for an unknown Uri; it neither downloads nor
        /// checks that the file exists.
        /// </summary>
        string IResourceManager.GetResourceLocalPath(Uri resourceUri)
        {
            if (resourceUri == null)
            {
                return null;
            }

            string localFilePath;
            lock (_accessLock)
            {
                _localResources.TryGetValue(resourceUri, out localFilePath);
            }
            return localFilePath;
        }

        #endregion
    }
}
