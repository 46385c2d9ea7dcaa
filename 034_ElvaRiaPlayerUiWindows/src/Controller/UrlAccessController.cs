namespace ElvaRia.Player.Ui.Windows.Controller
{
    using System;
    using System.ComponentModel.Design;
    using System.Diagnostics;

    /// <summary>
    /// Opens a url in the default web browser. A failure to start the browser is thrown to the
    /// caller, which tells the user.
    /// </summary>
    internal class UrlAccessController : IDisposable, IServiceProvider
    {
        private bool disposed;
        private ServiceContainer services;

        ~UrlAccessController()
        {
            this.Dispose(false);
        }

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
                    this.services.Dispose();
                }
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

        public UrlAccessController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Starts the default web browser on the url: through the shell on Windows, through
        /// xdg-open elsewhere (Mono's shell start does not reach a url handler).
        /// </summary>
        public void Access(string url)
        {
            if (String.IsNullOrEmpty(url))
            {
                throw new ArgumentException("There is no url to open.");
            }

            ProcessStartInfo start = Environment.OSVersion.Platform == PlatformID.Unix
                ? new ProcessStartInfo("xdg-open", "\"" + url + "\"") { UseShellExecute = false }
                : new ProcessStartInfo(url) { UseShellExecute = true };
            using (Process.Start(start))
            {
            }
        }
    }
}
