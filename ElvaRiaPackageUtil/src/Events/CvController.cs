using System;
using System.Threading;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// Base of worker controllers: workers Set() SignalHandle, and observers wait on it through
    /// ThreadPool.RegisterWaitForSingleObject, keeping the result in RegisteredWaitHandle.
    /// </summary>
    public class CvController : IDisposable
    {
        protected bool blDisposed;
        private AutoResetEvent hdlSignal;

        public CvController()
        {
            this.hdlSignal = new AutoResetEvent(false);
        }

        ~CvController()
        {
            this.Dispose(false);
        }

        public AutoResetEvent SignalHandle
        {
            get { return this.hdlSignal; }
        }

        public RegisteredWaitHandle RegisteredWaitHandle { get; set; }

        public virtual void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (this.blDisposed)
                return;
            this.blDisposed = true;
            if (disposing)
            {
                if (this.RegisteredWaitHandle != null)
                {
                    this.RegisteredWaitHandle.Unregister(null);
                    this.RegisteredWaitHandle = null;
                }
                if (this.hdlSignal != null)
                    this.hdlSignal.Close();
            }
        }
    }
}
