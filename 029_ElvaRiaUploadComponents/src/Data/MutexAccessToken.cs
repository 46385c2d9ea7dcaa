using System;
using System.Threading;
using ElvaRia.Data.Local;

namespace ElvaRia.Upload.Components.Data
{
    /// <summary>
    /// Works with MutexHelper class. 
    /// You cannot directly create an instance of this object. It will be created when call the MutexHelper.RequireAccess().
    /// </summary>
    public class MutexAccessToken : IDisposable
    {
        private Mutex accessMutex;

        #region IDisposable(Dispose Pattern)
        /// <summary>
        /// Closing the handle does not give up ownership, so call ReleaseMutex first while the
        /// mutex is held.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.Disposed)
            {
                if (accessMutex != null)
                {
                    accessMutex.Close();
                }

                this.Disposed = true;
            }
        }
        #endregion

        #region Properties
        public bool ExitContext { get; set; }
        public int MillisecondTimeout { get; set; }
        public bool IgnoreTimeout { get; set; }
        public bool Disposed { get; protected set; }
        #endregion

        #region Constructor
        /// <param name="mutexId">The GUID that identifies this mutex.</param>
        public MutexAccessToken(string mutexId)
        {
            Disposed = false;
            ExitContext = false;
            // -1 makes WaitOne block until the mutex is acquired, so it returns true unless the
            // wait fails.
            MillisecondTimeout = -1;
            IgnoreTimeout = true; // ignore the accquire mutex timeout

            accessMutex = WaitHandleCreator.CreateMutex(mutexId);
        }
        #endregion

        ~MutexAccessToken()
        {
            Dispose(false);
        }

        public bool WaitOne()
        {
            return accessMutex.WaitOne(MillisecondTimeout, ExitContext);
        }

        /// <summary>
        /// This must be called on the thread that acquired the mutex through WaitOne, or it throws.
        /// </summary>
        public void ReleaseMutex()
        {
            accessMutex.ReleaseMutex();
        }
    }
}
