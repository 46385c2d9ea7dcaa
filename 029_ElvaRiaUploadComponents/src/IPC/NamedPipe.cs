/*
 * Wraps one named-pipe handle with separate reader and writer helpers so data can flow
 * asynchronously between the pipe and caller-supplied streams. A derived class opens the handle in
 * CreatePipe, and the base constructor then builds the reader and writer and subscribes to their
 * events. Begin calls cancel any transfer in flight, reset the related status bits, set Reading or
 * Writing and hand off to the helper. The helper's completion or abort events come back through
 * the On methods, which notify subscribers and then clear those bits. Failures other than thread
 * aborts are logged and turned into abort events rather than thrown.
 */
namespace ElvaRia.Upload.Components.IPC {
    using Microsoft.Win32.SafeHandles;
    using System;
    using System.Text;
    using System.IO;
    using System.Threading;

    using ElvaRiaPackageUtil ;
    using ElvaRiaPackageUtil.Log ;


    public abstract class NamedPipe : IDisposable {
        //pipe variables
        protected bool blDisposed;
        /// <summary>
        /// Bit flags combined with | and tested with &amp;. Nothing in this class sets Created, yet
        /// both Begin methods refuse to start without it, so the derived CreatePipe or other
        /// subclass code has to put it there.
        /// </summary>
        protected PipeStatus intStatus;
        protected long lngTimeConnected;
        protected string strSvrPipeName;
        protected SafeFileHandle hdlSvrPipe;
        private NamedPipeReader hdlSrcReader;
        private NamedPipeWriter hdlDesWriter;

        //event handlers
        public event EventHandler WriteAborted;
        public event EventHandler WriteCompleted;
        public event EventHandler ReadAborted;
        public event EventHandler ReadCompleted;

        //pipe properties
        public bool Disposed { get { return this.blDisposed; } }
        public PipeStatus Status { get { return this.intStatus; } }
        public long TimeConnected { get { return this.lngTimeConnected; } }
        public string PipeName { get { return this.strSvrPipeName; } }
        public SafeFileHandle PipeHandle { get { return this.hdlSvrPipe; } }

        protected NamedPipe() {
            this.blDisposed = false;
            this.intStatus = 0;
            this.lngTimeConnected = 0;
            this.strSvrPipeName = String.Empty;
            this.hdlSvrPipe = null;
            this.hdlSrcReader = null;
            this.hdlDesWriter = null;
            return;
        }

        /// <summary>
        /// The name is stored before CreatePipe runs so derived code can use it, and the reader and
        /// writer are built only after the pipe is set up. Because CreatePipe is called from the
        /// base constructor, it runs before any derived constructor body.
        /// </summary>
        public NamedPipe(string lpStrServerPipeName) : this() {
            if (lpStrServerPipeName == null) {
                throw new ArgumentNullException("Pipe name cannot be null.");
            }
            if (lpStrServerPipeName.Length == 0) {
                throw new ArgumentException("Pipe name cannot be empty.");
            }
            this.strSvrPipeName = lpStrServerPipeName;
            this.CreatePipe();
            this.CreateSourceReader();
            this.CreateDestinationWriter();
            return;
        }

        protected abstract void CreatePipe();

        /// <summary>
        /// A failure here is logged and swallowed, leaving the reader null. BeginRead then fails
        /// inside its own try block and is reported through ReadAborted, EndRead returns 0, and
        /// CancelRead does nothing.
        /// </summary>
        private void CreateSourceReader() {
            try {
                this.hdlSrcReader = new NamedPipeReader(this);
                this.hdlSrcReader.ReadAborted += new EventHandler(this.hdlSrcReader_ReadAborted);
                this.hdlSrcReader.ReadCompleted += new EventHandler(this.hdlSrcReader_ReadCompleted);
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{0A1F9812-AEBA-4c79-85F5-BBAB4F5A6810}");
            }
            return;
        }

        /// <summary>
        /// Relays the reader's event only when the argument is an OperationAbortedEventArgs or a
        /// subclass of it. A null or other argument is dropped, so subscribers are not told and the
        /// reading bits stay set.
        /// </summary>
        private void hdlSrcReader_ReadAborted(Object sender, EventArgs e) {
            if ((e != null) && (typeof(OperationAbortedEventArgs).IsAssignableFrom(e.GetType()))) {
                this.OnReadAborted((OperationAbortedEventArgs)e);
            }
            return;
        }

        private void hdlSrcReader_ReadCompleted(Object sender, EventArgs e) {
            if ((e != null) && (typeof(OperationEventArgs).IsAssignableFrom(e.GetType()))) {
                this.OnReadCompleted((OperationEventArgs)e);
            }
            return;
        }

        /// <summary>
        /// Mirrors CreateSourceReader: a failure is logged and leaves the writer null.
        /// </summary>
        private void CreateDestinationWriter() {
            try {
                this.hdlDesWriter = new NamedPipeWriter(this);
                this.hdlDesWriter.WriteAborted += new EventHandler(this.hdlDesWriter_WriteAborted);
                this.hdlDesWriter.WriteCompleted += new EventHandler(this.hdlDesWriter_WriteCompleted);
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{47F180C0-529F-4933-826E-F0DBB7884B33}");
            }
            return;
        }

        private void hdlDesWriter_WriteAborted(Object sender, EventArgs e) {
            if ((e != null) && (typeof(OperationAbortedEventArgs).IsAssignableFrom(e.GetType()))) {
                this.OnWriteAborted((OperationAbortedEventArgs)e);
            }
            return;
        }

        private void hdlDesWriter_WriteCompleted(Object sender, EventArgs e) {
            if ((e != null) && (typeof(OperationEventArgs).IsAssignableFrom(e.GetType()))) {
                this.OnWriteCompleted((OperationEventArgs)e);
            }
            return;
        }

        public virtual void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
            return;
        }

        /// <summary>
        /// The disposing argument is not consulted, and this class has no finalizer, so this runs
        /// only through Dispose(). The writer and reader are disposed before the handle they work
        /// on is closed.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!this.blDisposed) {
                if (this.hdlDesWriter != null) { this.hdlDesWriter.Dispose(); }
                if (this.hdlSrcReader != null) { this.hdlSrcReader.Dispose(); }
                this.DisposePipe();
                this.blDisposed = true;
            }
            return;
        }

        /// <summary>
        /// The inner try lets Dispose still run on the handle when Close throws. Status is then
        /// assigned rather than combined, so all earlier bits are replaced by Disconnected alone.
        /// </summary>
        private void DisposePipe() {
            try {
                if (this.hdlSvrPipe != null) {
                    try
                    {
                        if (!this.hdlSvrPipe.IsClosed)
                        {
                            this.hdlSvrPipe.Close();
                        }
                    }
                    catch (ThreadAbortException _e)
                    {
                        throw _e;
                    }
                    catch (Exception _ex)
                    {
                        LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{1822718A-46EF-4df7-99BC-1EE68B1718E1}");
                    }
                    this.hdlSvrPipe.Dispose();
                }
                this.intStatus = PipeStatus.Disconnected;
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{CC744237-9DAF-4bff-B3EF-62A481E86E40}");
            }
            return;
        }

        /// <summary>
        /// Convenience overload that forwards -1 as the length limit. The four-argument overload
        /// catches its own errors, so this outer catch only sees what escapes it.
        /// </summary>
        public void BeginRead(Stream lpHdlDesStream, int intDesOffSet, SeekOrigin intDesSeekOrigin) {
            try {
                this.BeginRead(lpHdlDesStream, intDesOffSet, intDesSeekOrigin, -1);
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{56C84CEB-A953-475c-8FA2-722F37E17739}");
            }
            return;
        }

        /// <summary>
        /// A null stream or a pipe without Created fails before anything in flight is touched. The
        /// failure is logged and reported through ReadAborted with the destination stream as its
        /// argument.
        /// </summary>
        public void BeginRead(Stream lpHdlDesStream, int intDesOffSet, SeekOrigin intDesSeekOrigin, long lngMaxSrcReadLength) {
            try {
                if (lpHdlDesStream == null) {
                    throw new ArgumentNullException(String.Format("No destination stream is provided. Pipe: {0}", this.strSvrPipeName));
                }
                if ((intStatus & PipeStatus.Created) == 0) {
                    throw new Exception(String.Format("Pipe hasn't been created. Pipe: {0}", this.strSvrPipeName));
                }
                // A read still in progress is ended, and its Reading and CancelReading bits are
                // cleared, before Reading is set again. This way the reader is not reused
                // mid-transfer, and a stale CancelReading never carries into the new read.
                this.CancelRead();
                this.RemoveReadingFlags();
                this.intStatus |= PipeStatus.Reading;
                this.hdlSrcReader.BeginRead(lpHdlDesStream, intDesOffSet, intDesSeekOrigin, lngMaxSrcReadLength);
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{2B69228B-46FF-46dc-833E-EA10B26CC6C8}");
                this.OnReadAborted(new OperationAbortedEventArgs(lpHdlDesStream, _ex, "Cannot start reading."));
            }
            return;
        }

        /// <summary>
        /// Returns the reader's count, or 0 when there is no reader or the reader throws. A zero
        /// therefore does not tell a failed call from an empty transfer.
        /// </summary>
        public long EndRead() {
            long lngBytesWriten = 0;
            try {
                if (this.hdlSrcReader != null) {
                    lngBytesWriten = this.hdlSrcReader.EndRead();
                }
                return lngBytesWriten;
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{29EC03C9-A848-4a9f-AEE2-F7955B64DA29}");
                return 0;
            }
        }

        /// <summary>
        /// Acts only while a DataReceiveInProgress bit is set. CancelReading is raised before
        /// EndRead so it is already visible in Status while EndRead runs. It is cleared again by
        /// the next BeginRead or by OnReadAborted or OnReadCompleted.
        /// </summary>
        public void CancelRead() {
            try {
                if (((this.intStatus & PipeStatus.DataReceiveInProgress) > 0) && (this.hdlSrcReader != null)) {
                    this.intStatus |= PipeStatus.CancelReading;
                    this.hdlSrcReader.EndRead();
                }
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{5C035889-2603-4a5e-8516-5087C7D52439}");
            }
            return;
        }

        /// <summary>
        /// Encodes with ASCII, so characters outside ASCII become '?'. A null string fails in
        /// GetBytes and is reported through WriteAborted with a null stream and exception. Each
        /// overload below also raises WriteAborted for a thread abort before rethrowing, so an
        /// abort during the start can fire the event up to three times through this overload.
        /// </summary>
        public void BeginWrite(string lpStrContent) {
            Byte[] arrData = null;
            try {
                arrData = Encoding.ASCII.GetBytes(lpStrContent);
                this.BeginWrite(arrData);
            }
            catch (ThreadAbortException _e) {
                this.OnWriteAborted(new OperationAbortedEventArgs(null, _e, "Start writing was cancelled"));
                throw _e;
            }
            catch (Exception _ex) {
                this.OnWriteAborted(new OperationAbortedEventArgs(null, null, "Cannot start writing."));
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{72D1B42D-B8E8-4940-B8D9-B6B7AB490036}");
            }
            return;
        }

        /// <summary>
        /// MemoryStream wraps the array without copying it and is handed to the writer, not
        /// disposed here, so changing the array before the write finishes changes what is sent. A
        /// null array fails in the MemoryStream constructor and is reported through WriteAborted.
        /// </summary>
        public void BeginWrite(Byte[] lpArrContent) {
            MemoryStream hdlDataStream = null;
            try {
                hdlDataStream = new MemoryStream(lpArrContent);
                this.BeginWrite(hdlDataStream, 0, SeekOrigin.Begin);
            }
            catch (ThreadAbortException _e) {
                this.OnWriteAborted(new OperationAbortedEventArgs(null, _e, "Start writing was cancelled"));
                throw _e;
            }
            catch (Exception _ex) {
                this.OnWriteAborted(new OperationAbortedEventArgs(null, null, "Cannot start writing."));
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{84ED45AF-F8A1-4536-B8CA-9CAC8E645892}");
            }
            return;
        }

        /// <summary>
        /// Forwards -1 as the length limit; errors are already handled by the overload it calls.
        /// </summary>
        public void BeginWrite(Stream lpHdlSrcStream, int intSrcOffSet, SeekOrigin intSrcSeekOrigin) {
            try {
                this.BeginWrite(lpHdlSrcStream, intSrcOffSet, intSrcSeekOrigin, -1);
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{EBDF8554-7601-45cf-AFA6-A795FB7F0217}");
            }
            return;
        }

        public void BeginWrite(Stream lpHdlSrcStream, int intSrcOffSet, SeekOrigin intSrcSeekOrigin, long lngDesMaxWriteLength) {
            try {
                if (lpHdlSrcStream == null) {
                    throw new ArgumentNullException(String.Format("No source stream is provided. Pipe: {0}", this.strSvrPipeName));
                }
                // Cancel and flag clearing run before the Created check. On an uncreated pipe, a
                // running write is still stopped, and the method then reports it through
                // WriteAborted.
                this.CancelWrite();
                this.RemoveWritingFlags();
                if ((intStatus & PipeStatus.Created) == 0)
                {
                    throw new Exception(String.Format("Pipe hasn't been created. Pipe: {0}", this.strSvrPipeName));
                }
                this.intStatus |= PipeStatus.Writing;
                this.hdlDesWriter.BeginWrite(lpHdlSrcStream, intSrcOffSet, intSrcSeekOrigin, lngDesMaxWriteLength);
            }
            catch (ThreadAbortException _e) {
                this.OnWriteAborted(new OperationAbortedEventArgs(lpHdlSrcStream, _e, "Start writing was cancelled"));
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{761A156D-D2FD-4733-A5F0-688C040D30AB}");
                this.OnWriteAborted(new OperationAbortedEventArgs(lpHdlSrcStream, _ex, "Cannot start writing."));
            }
            return;
        }

        /// <summary>
        /// Forwards to the writer when one exists. Unlike EndRead, it returns no byte count, and
        /// failures are only logged.
        /// </summary>
        public void EndWrite() {
            try {
                if (this.hdlDesWriter != null) {
                    this.hdlDesWriter.EndWrite();
                }
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{50B059C9-7E07-4b0f-BF13-69DD463F66B6}");
            }
            return;
        }

        /// <summary>
        /// Same pattern as CancelRead, keyed on DataTransmitInProgress and CancelWriting.
        /// </summary>
        public void CancelWrite() {
            try {
                if (((this.intStatus & PipeStatus.DataTransmitInProgress) > 0) && (this.hdlDesWriter != null)) {
                    this.intStatus |= PipeStatus.CancelWriting;
                    this.hdlDesWriter.EndWrite();
                }
            }
            catch (ThreadAbortException _e) {
                throw _e;
            }
            catch (Exception _ex) {
                LoggerManager<ElvaRiaPackageUtil.CvLogger>.RecordMessage(_ex, null, "{58B55DEF-B30C-4915-87C7-7D5CA6C7B739}");
            }
            return;
        }

        /// <summary>
        /// Each flag is subtracted only after the &amp; test shows it set. For a single-bit flag,
        /// subtracting a set bit clears just that bit; subtracting an absent one would borrow from
        /// and change other bits.
        /// </summary>
        private void RemoveReadingFlags() {
            if ((intStatus & PipeStatus.CancelReading) > 0) {
                intStatus = (PipeStatus)(intStatus - PipeStatus.CancelReading);
            }
            if ((this.intStatus & PipeStatus.Reading) > 0) {
                this.intStatus = (PipeStatus)(this.intStatus - PipeStatus.Reading);
            }
            return;
        }

        private void RemoveWritingFlags() {
            if ((this.intStatus & PipeStatus.CancelWriting) > 0) {
                this.intStatus = (PipeStatus)(this.intStatus - PipeStatus.CancelWriting);
            }
            if ((this.intStatus & PipeStatus.Writing) > 0) {
                this.intStatus = (PipeStatus)(this.intStatus - PipeStatus.Writing);
            }
            return;
        }

        /// <summary>
        /// Subscribers run before the bits are cleared, so they still see Reading in Status. It
        /// also means a BeginRead started from inside a handler has its Reading bit cleared here
        /// once the handler returns.
        /// </summary>
        protected virtual void OnReadAborted(OperationAbortedEventArgs e) {
            if (this.ReadAborted != null) {
                this.ReadAborted(this, e);
            }
            this.RemoveReadingFlags();
            return;
        }

        protected virtual void OnReadCompleted(OperationEventArgs e) {
            if (this.ReadCompleted != null) {
                this.ReadCompleted(this, e);
            }
            this.RemoveReadingFlags();
            return;
        }

        /// <summary>
        /// Same order as OnReadAborted: WriteAborted subscribers run first, then the writing bits
        /// are cleared.
        /// </summary>
        protected virtual void OnWriteAborted(OperationAbortedEventArgs e) {
            if (this.WriteAborted != null) {
                this.WriteAborted(this, e);
            }
            this.RemoveWritingFlags();
            return;
        }

        protected virtual void OnWriteCompleted(OperationEventArgs e) {
            if (this.WriteCompleted != null) {
                this.WriteCompleted(this, e);
            }
            this.RemoveWritingFlags();
            return;
        }
    }
}
