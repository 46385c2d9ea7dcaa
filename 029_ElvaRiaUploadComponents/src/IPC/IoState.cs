/*
 * Carries the state of one stream-to-stream pipe transfer: a buffer allocated once at
 * construction, the source and destination streams, and byte counters that the owning code reads
 * and updates between asynchronous steps. NamedPipeIoWrapper.VerifyAsyncResult accepts an async
 * result only when its AsyncState is an IoState, so instances travel as the state object of the
 * async calls. Disposal drops references but closes neither stream.
 */
namespace ElvaRia.Upload.Components.IPC {
    using System;
    using System.IO;

    internal class IoState : IDisposable {
        //stream variables
        private bool blDisposed;
        private int intLastByteTransferred;
        private long lngTtlByteTransferred;
        private long lngMaxByteTransferred;
        private byte[] arrByteBuffer;
        private Stream hdlSrcStream;
        private Stream hdlDesStream;

        //stream properties
        internal bool Disposed { get { return this.blDisposed; } }

        internal int LastByteTransferring {
            set { this.intLastByteTransferred = value; }
            get { return this.intLastByteTransferred; }
        }

        internal long TotalByteTransferred {
            get { return this.lngTtlByteTransferred; }
            set { this.lngTtlByteTransferred = value; }
        }

        internal long MaximumByteTransferred {
            get { return this.lngMaxByteTransferred; }
            set { this.lngMaxByteTransferred = value; }
        }

        internal byte[] DataBuffer { get { return this.arrByteBuffer; } }

        internal Stream SourceStream {
            get { return this.hdlSrcStream; }
            set { this.hdlSrcStream = value; }
        }

        internal Stream DestinationStream {
            get { return this.hdlDesStream; }
            set { this.hdlDesStream = value; }
        }

        internal IoState() {
            this.blDisposed = false;
            this.intLastByteTransferred = 0;
            this.lngTtlByteTransferred = 0;
            this.lngMaxByteTransferred = 0;
            // Every instance gets its own buffer of CvConstants.PIPE_DATA_BUFFER_SIZE bytes, and
            // DataBuffer has no setter, so the size stays fixed for the life of the state.
            this.arrByteBuffer = new byte[CvConstants.PIPE_DATA_BUFFER_SIZE];
            this.hdlSrcStream = null;
            this.hdlDesStream = null;
            return;
        }

        internal IoState(Stream lpHdlSrcStream, Stream lpHdlDesStream) : this() {
            this.hdlSrcStream = lpHdlSrcStream;
            this.hdlDesStream = lpHdlDesStream;
            return;
        }

        ~IoState() { this.Dispose(false); return; }

        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
            return;
        }

        /// <summary>
        /// Only sets references to null. The streams are not closed, so whoever supplied them must
        /// close them. From the finalizer (disposing false), only the flag changes, and later calls
        /// do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!this.blDisposed) {
                if (disposing) {
                    this.arrByteBuffer = null;
                    this.hdlSrcStream = null;
                    this.hdlDesStream = null;
                }
                this.blDisposed = true;
            }
            return;
        }
    }
}
