/*
 * Base for the pipe reader and writer helpers. Each wrapper keeps its NamedPipe, the IAsyncResult
 * of the current operation and an auto-reset event, while a derived class supplies the stream it
 * works on through PipeStream. VerifyAsyncResult lets derived code check that an async result
 * carries an IoState before casting it.
 */
namespace ElvaRia.Upload.Components.IPC {
    using System;
    using System.IO;
    using System.Threading;

    internal abstract class NamedPipeIoWrapper : IDisposable {
        protected const int WAIT_TIMEOUT = 30000;
        protected bool blDisposed;
        protected IAsyncResult hdlAsyncResult;
        /// <summary>
        /// Starts unsignaled. As an AutoResetEvent, it releases one waiter per Set and then resets
        /// by itself.
        /// </summary>
        protected AutoResetEvent hdlComplete;
        protected NamedPipe hdlTargetPipe;

        protected NamedPipeIoWrapper() {
            this.blDisposed = false;
            this.hdlAsyncResult = null;
            this.hdlComplete = new AutoResetEvent(false);
            this.hdlTargetPipe = null;
            return;
        }

        internal NamedPipeIoWrapper(NamedPipe lpHdlTargetPipe) : this() {
            this.hdlTargetPipe = lpHdlTargetPipe;
            return;
        }

        internal abstract Stream PipeStream { get; }

        ~NamedPipeIoWrapper() { this.Dispose(false); return; }

        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
            return;
        }

        /// <summary>
        /// Runs the same from the finalizer as from Dispose(). After the event is closed, it can no
        /// longer be waited on or set.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!this.blDisposed) {
                if (this.hdlComplete != null) {
                    this.hdlComplete.Close();
                }
                this.hdlAsyncResult = null;
                this.hdlTargetPipe = null;
                this.blDisposed = true;
            }
            return;
        }

        void IDisposable.Dispose() { this.Dispose(); }

        /// <summary>
        /// Throws unless the result, its AsyncState and that state's type all check out. IoState or
        /// a subclass passes, while a state that is, for example, a string gets the
        /// ArgumentException.
        /// </summary>
        protected void VerifyAsyncResult(IAsyncResult lpHdlAsyncResult) {
            if (lpHdlAsyncResult == null) {
                throw new ArgumentNullException(String.Format("Async result is null. Pipe: {0}", this.hdlTargetPipe.PipeName));
            }
            if (lpHdlAsyncResult.AsyncState == null) {
                throw new ArgumentNullException(String.Format("Async result state is null. Pipe: {0}", this.hdlTargetPipe.PipeName));
            }
            if (!(typeof(IoState).IsAssignableFrom(lpHdlAsyncResult.AsyncState.GetType()))) {
                throw new ArgumentException(String.Format("The async result state is not in a valid format. Pipe: {0}; Format: {1}", this.hdlTargetPipe.PipeName, lpHdlAsyncResult.AsyncState.GetType().ToString()));
            }
            return;
        }
    }
}
