using System;
using System.IO;
using System.Threading;

using ElvaRia.Upload.Components.Controller;

namespace ElvaRia.Upload.Components.Conversion
{
    /// <summary>
    /// Base of the media converters: a procedure that converts SourceFilePath into DestinationFilePath.
    /// SignalHandle is set on each progress message and at the end, so a registered wait can follow it.
    /// </summary>
    public abstract class CvConverter : IProcedureController, IDisposable
    {
        #region member variables

        /// <summary>Set once Dispose(bool) has run.</summary>
        protected bool blDisposed;

        /// <summary>Set while a stop has been requested; the converters clear it on Start.</summary>
        protected volatile bool blStopping;

        /// <summary>Signalled on every progress update and at the end of the conversion.</summary>
        protected AutoResetEvent hdlSignal;

        // 0 - unhandled, 1 - handled; set through Interlocked.Exchange.
        private int intHandled;

        private string strSrcFilePath;

        #endregion

        #region abstract methods

        public abstract void Start(object parameter);

        public abstract void Stop();

        public abstract void Abort();

        public abstract void WaitForFinish();

        #endregion // abstract methods

        #region custom events

        public event EventHandler ProcedureStarted;

        public event EventHandler ProcedureAborted;

        public event EventHandler ProcedureFinished;

        public event EventHandler MessageReceived;

        #endregion // custom events

        #region properties

        public bool Handled
        {
            get { return intHandled != 0; }
            set { Interlocked.Exchange(ref intHandled, value ? 1 : 0); }
        }

        public object Tag { get; set; }

        public string SourceFilePath
        {
            get { return strSrcFilePath; }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Source file path cannot be null.");
                }
                if (value.Trim().Length == 0)
                {
                    throw new ArgumentException("No source file is provided.");
                }
                strSrcFilePath = Path.GetFullPath(value);
            }
        }

        public string DestinationFilePath { get; set; }

        /// <summary>The handle that a waiter registers on to follow the progress.</summary>
        public WaitHandle SignalHandle
        {
            get { return hdlSignal; }
        }

        /// <summary>The registration of a waiter on SignalHandle; unregistered when disposed.</summary>
        public RegisteredWaitHandle RegisteredWaitHandle { get; set; }

        #endregion // properties

        protected CvConverter()
        {
            blDisposed = false;
            intHandled = 0;
            strSrcFilePath = string.Empty;
            hdlSignal = new AutoResetEvent(false);
        }

        ~CvConverter()
        {
            Dispose(false);
        }

        public virtual void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!blDisposed && disposing)
            {
                if (RegisteredWaitHandle != null)
                {
                    RegisteredWaitHandle.Unregister(null);
                    RegisteredWaitHandle = null;
                }
                hdlSignal.Close();
            }
            blDisposed = true;
        }

        #region OnEvent()

        protected virtual void OnProcedureStarted(EventArgs e)
        {
            ProcedureStarted?.Invoke(this, e);
        }

        protected virtual void OnProcedureAborted(EventArgs e)
        {
            // No signal here: observers of the signal report progress, which would overwrite the final state.
            ProcedureAborted?.Invoke(this, e);
        }

        protected virtual void OnProcedureFinished(EventArgs e)
        {
            // No signal here: observers of the signal report progress, which would overwrite the final state.
            ProcedureFinished?.Invoke(this, e);
        }

        protected virtual void OnMessageReceived(EventArgs e)
        {
            SetSignal();
            MessageReceived?.Invoke(this, e);
        }

        #endregion // OnEvent()

        private void SetSignal()
        {
            try
            {
                if (!blDisposed)
                {
                    hdlSignal.Set();
                }
            }
            catch (ObjectDisposedException)
            {
            }
        }
    }
}
