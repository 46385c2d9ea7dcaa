/*
 * Reads a named pipe asynchronously into a caller's destination stream in buffer-sized chunks.
 * BeginRead checks the pipe's status flags, prepares an IoState holding source, destination,
 * buffer and byte counts, and hands it to ReadFromStream, which issues each BeginRead on the pipe
 * stream with ReadCallback as continuation. ReadCallback writes each chunk and chains the next
 * read until a zero-byte read, the byte limit or a cancel, then raises ReadCompleted or
 * ReadAborted, which also signal hdlComplete. EndRead blocks on that signal, bounded by
 * WAIT_TIMEOUT, and returns the bytes counted; the latest async result is the shared state the
 * stream properties read from.
 */
using System;
using System.IO;

using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.IPC
{
    internal class NamedPipeReader : NamedPipeIoWrapper
    {
        #region Event declaration

        /// <summary>
        /// Raised when a read stops for cancellation, an unusable stream or an error; its args
        /// carry the destination stream and any exception.
        /// </summary>
        internal event EventHandler ReadAborted;
        /// <summary>
        /// Raised on a zero-byte read or when the byte limit is reached, with the destination
        /// stream in its args.
        /// </summary>
        internal event EventHandler ReadCompleted;

        #endregion

        #region Property

        /// <summary>
        /// Null until a read has been issued, since it comes from the state of the latest async
        /// result.
        /// </summary>
        internal override Stream PipeStream
        {
            get
            {
                return GetReadSourceStream();
            }
        }

        internal Stream DestinationStream
        {
            get
            {
                return GetReadDestinationStream();
            }
        }

        #endregion

        internal NamedPipeReader(NamedPipe lpHdlSrcPipe)
            : base(lpHdlSrcPipe)
        {
        }

        #region Overrid methods

        /// <summary>
        /// Waits for any pending read, bounded by the timeout in EndRead, before the base class
        /// releases its resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!blDisposed)
                EndRead();

            base.Dispose(disposing);
        }

        #endregion

        
        /// <summary>
        /// Errors are logged and reported through ReadAborted rather than thrown, except a thread
        /// abort, which propagates. A lngMaxSrcReadLength of zero or less means read until the pipe
        /// reports end of data.
        /// </summary>
        internal void BeginRead(System.IO.Stream lpHdlDesStream, int intDesOffSet,
                                SeekOrigin intDesSeekOrigin, long lngMaxSrcReadLength)
        {
            IoState hdlIoState = null;

            try
            {
                // If this pipe has been cancelled, we cannot go to win32 beginRead() since it will
                // throw exception that is not deal with by the logic. An 'Access denied' Exception
                // will happen because the pipe handle is set to NULL.
                if ((hdlTargetPipe.Status & PipeStatus.Cancelling) > 0)
                    throw new Exception(string.Format("Reading is cancelled. Pipe: {0}",
                                                      hdlTargetPipe.PipeName));

                // We need a stream to save the read contents from the named pipe.
                if (lpHdlDesStream == null)
                    throw new ArgumentNullException(string.Format("No destination stream is provided. Pipe: {0}",
                                                                 hdlTargetPipe.PipeName));

                // Pipe should be created before any IO could be done.
                if ((hdlTargetPipe.Status & PipeStatus.Created) == 0)
                    throw new Exception(string.Format("Pipe hasn't been created. Pipe: {0}",
                                                      hdlTargetPipe.PipeName));

                // Create the state object.
                hdlIoState = new IoState();
                if (GetReadSourceStream() == null)
                {
                    // With no earlier read's state to reuse, a new asynchronous FileStream is
                    // opened over the pipe handle; otherwise the previous source stream is reused.
                    hdlIoState.SourceStream = new FileStream(hdlTargetPipe.PipeHandle, FileAccess.Read,
                                                             CvConstants.PIPE_DATA_BUFFER_SIZE, true);
                }
                else
                {
                    hdlIoState.SourceStream = GetReadSourceStream();
                }
                hdlIoState.DestinationStream = lpHdlDesStream;
                
                // Make sure the streams are still open and valid.
                if (!hdlIoState.SourceStream.CanRead)
                {
                    // These abort paths raise the event and return normally; no read is started.
                    OnReadAborted(new OperationAbortedEventArgs(hdlIoState.DestinationStream, null,
                                                                "The source stream is not readable"));
                }
                else if (!hdlIoState.DestinationStream.CanWrite)
                {
                    OnReadAborted(new OperationAbortedEventArgs(hdlIoState.DestinationStream, null,
                                                                "The destination stream is not writable"));
                }
                else
                {
                    // Start reading process.
                    if (hdlIoState.DestinationStream.CanSeek)
                    {
                        // The seek applies the caller's offset before any data is written; a
                        // non-seekable destination is only logged, and writing starts at its
                        // current position.
                        hdlIoState.DestinationStream.Seek(intDesOffSet, intDesSeekOrigin);
                    }
                    else
                    {
                        var argInfo = string.Format("The destination stream is not seekable. Pipe: {0}",
                                    hdlTargetPipe.PipeName);
                        const string argFault = "{0C6A8B61-93EF-43e9-B0FE-FA202812A3DB}";

                        CvLogger.RecordMessage(null, argInfo, argFault);
                    }

                    
                    hdlIoState.MaximumByteTransferred = lngMaxSrcReadLength;
                    // A return of zero means no read was issued, so completion is reported here
                    // instead of from ReadCallback.
                    if (ReadFromStream(hdlIoState) == 0)
                    {
                        OnReadCompleted(new OperationEventArgs(hdlIoState.DestinationStream));
                    }
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                // Rethrow thread abort exception.
                throw ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{2B69228B-46FF-46dc-833E-EA10B26CC6C8}");
                // lpHdlDesStream is used here because the state may not have been built when the
                // exception occurred.
                OnReadAborted(new OperationAbortedEventArgs(lpHdlDesStream, ex, "Cannot start reading."));
            }
        }

        /// <summary>
        /// Returns 0 at once when the pipe is neither reading nor cancelling, or when no
        /// IoState-bearing async result exists.
        /// </summary>
        internal long EndRead()
        {
            long lngRetVal = 0;

            try
            {
                // We cannot guarantee proper reaction, just set a hardcoded timeout.
                if (((hdlTargetPipe.Status & (PipeStatus.Reading | PipeStatus.Cancelling)) == 0) ||
                    (hdlAsyncResult == null) ||
                    (hdlAsyncResult.AsyncState == null) ||
                    (typeof (IoState).IsAssignableFrom(hdlAsyncResult.AsyncState.GetType()) == false))
                {
                    return lngRetVal;
                }

                // Returns after WAIT_TIMEOUT even if neither event has fired, so the count may
                // cover only part of the data.
                hdlComplete.WaitOne(WAIT_TIMEOUT, false);
                lngRetVal = ((IoState) hdlAsyncResult.AsyncState).TotalByteTransferred;

                return lngRetVal;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                // Rethrow thread abort exception.
                throw ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{38781CAB-FED8-4bed-ACDF-EFEE382C4593}");
                return 0;
            }
        }

        /// <summary>
        /// Continuation for each pipe read: ends it, adds its bytes to the running total, writes
        /// them to the destination, then chains the next read while the Reading flag stays set.
        /// </summary>
        private void ReadCallback(IAsyncResult lpHdlAsyncResult)
        {
            IoState hdlIoState = null;

            try
            {
                VerifyAsyncResult(lpHdlAsyncResult);

                hdlIoState = (IoState) lpHdlAsyncResult.AsyncState;

                // If read operation is cancelled, just throw exception and shut down the read.
                if (hdlIoState.Disposed)
                {
                    // A disposed state ends the chain here, before EndRead is called, and reports
                    // the read as aborted.
                    OnReadAborted(new OperationAbortedEventArgs(hdlIoState.DestinationStream, null,
                                                                "Read operation has been cancelled."));
                    return;
                }

                // Check whether the stream. if no more byte is transferred, finish the operation
                hdlIoState.LastByteTransferring = hdlIoState.SourceStream.EndRead(lpHdlAsyncResult);
                hdlIoState.TotalByteTransferred += hdlIoState.LastByteTransferring;

                // Zero bytes marks end of stream, so completion is reported before anything is
                // written.
                if (hdlIoState.LastByteTransferring == 0)
                {
                    OnReadCompleted(new OperationEventArgs(hdlIoState.DestinationStream));
                    return;
                }

                // Write the state to the destination stream then continue reading.
                hdlIoState.DestinationStream.Write(hdlIoState.DataBuffer, 0,
                                              hdlIoState.LastByteTransferring);
                // The Cancelling flag is checked only after this chunk is written and counted, so
                // a cancelled read still keeps its last chunk.
                if ((hdlTargetPipe.Status & PipeStatus.Cancelling) > 0)
                {
                    OnReadAborted(new OperationAbortedEventArgs(hdlIoState.DestinationStream, null,
                                                                string.Format("Reading is cancelled.")));
                }
                else if ((hdlTargetPipe.Status & PipeStatus.Reading) > 0)
                {
                    // Example: a limit of 10000 with a 4096-byte buffer reads 4096, 4096, then
                    // 1808; at a total of 10000 the next call issues nothing and returns 0, and
                    // completion fires here.
                    if (ReadFromStream(hdlIoState) == 0)
                    {
                        OnReadCompleted(new OperationEventArgs(hdlIoState.DestinationStream));
                    }
                }
                else
                {
                    OnReadAborted(new OperationAbortedEventArgs(hdlIoState.DestinationStream, null,
                                                                "No read operation flag is detected."));
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                // The abort event fires before the thread abort is rethrown, so listeners and
                // EndRead waiters are released.
                OnReadAborted(new OperationAbortedEventArgs(GetReadDestinationStream(), ex,
                                                                "Read operation is cancelled."));
                // Rethrow thread abort exception.
                throw ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{2F117DFA-4BAE-4b94-8817-53BE3D849CD7}");
                OnReadAborted(new OperationAbortedEventArgs(GetReadDestinationStream(), ex,
                                                            "Error occurred in read operation."));
            }
        }

        /// <summary>
        /// Computes the next chunk size: a full buffer when no limit is set, otherwise the smaller
        /// of the buffer length and the bytes left, or 0 once the total reaches the limit.
        /// </summary>
        private int ReadFromStream(IoState lpHdlIoState)
        {
            int intRetVal = 0;

            try
            {
                if (lpHdlIoState.MaximumByteTransferred <= 0)
                {
                    intRetVal = lpHdlIoState.DataBuffer.Length;
                }
                else if (lpHdlIoState.TotalByteTransferred < lpHdlIoState.MaximumByteTransferred)
                {
                    if ((lpHdlIoState.MaximumByteTransferred - lpHdlIoState.TotalByteTransferred) >= lpHdlIoState.DataBuffer.Length)
                    {
                        intRetVal = lpHdlIoState.DataBuffer.Length;
                    }
                    else
                    {
                        // The cast fits in int because this branch runs only when the remainder is
                        // below the buffer length.
                        intRetVal = (int) (lpHdlIoState.MaximumByteTransferred - lpHdlIoState.TotalByteTransferred);
                    }
                }

                lpHdlIoState.LastByteTransferring = intRetVal;
                // hdlAsyncResult is replaced with each issued read, so it holds the most recent
                // read's state, which EndRead and the stream properties read.
                if (intRetVal > 0)
                    hdlAsyncResult = lpHdlIoState.SourceStream.BeginRead(lpHdlIoState.DataBuffer, 0,
                                                                         lpHdlIoState.LastByteTransferring,
                                                                         ReadCallback, lpHdlIoState);

                return intRetVal;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                // Rethrow thread abort exception.
                throw ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{EAA6AFD4-F646-4c38-BB13-A4BB438D9C64}");
                // Rethrown after logging so BeginRead or ReadCallback can report the abort.
                throw ex;
            }
        }

        /// <summary>
        /// Listeners run before hdlComplete is set, so EndRead waiters resume only after the
        /// handlers return; a failing Set is ignored.
        /// </summary>
        private void OnReadAborted(OperationAbortedEventArgs e)
        {
            if (ReadAborted != null)
            {
                ReadAborted(this, e);
            }

            // Release the locking parallel thread waitting for read to end.
            try
            {
                hdlComplete.Set();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Same ordering as OnReadAborted: handlers run first, then hdlComplete is set.
        /// </summary>
        private void OnReadCompleted(OperationEventArgs e)
        {
            if (ReadCompleted != null)
            {
                ReadCompleted(this, e);
            }

            // Release the locking parallel thread waitting for read to end.
            try
            {
                hdlComplete.Set();
            }
            catch
            {
            }
        }

        
        /// <summary>
        /// Returns null when there is no async result or its state is not an IoState; failures are
        /// logged and also give null.
        /// </summary>
        private Stream GetReadSourceStream()
        {
            try
            {
                if (hdlAsyncResult == null ||
                    (hdlAsyncResult.AsyncState == null) ||
                    (typeof(IoState).IsAssignableFrom(hdlAsyncResult.AsyncState.GetType()) == false))
                {
                    return null;
                }

                return ((IoState)hdlAsyncResult.AsyncState).SourceStream;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                // Rethrow thread abort exception.
                throw ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{6908A5E8-B524-4b3e-B67C-B1B9D1FDEDCB}");
                return null;
            }
        }

        /// <summary>
        /// Mirrors GetReadSourceStream for the destination stream of the latest read.
        /// </summary>
        private Stream GetReadDestinationStream()
        {
            try
            {
                if (hdlAsyncResult == null ||
                    (hdlAsyncResult.AsyncState == null) ||
                    (typeof (IoState).IsAssignableFrom(hdlAsyncResult.AsyncState.GetType()) == false))
                {
                    return null;
                }

                return ((IoState) hdlAsyncResult.AsyncState).DestinationStream;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                // Rethrow thread abort exception.
                throw ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{E15FCF25-21B6-4978-BFC1-6D70A11046AC}");
                return null;
            }
        }
    }
}
