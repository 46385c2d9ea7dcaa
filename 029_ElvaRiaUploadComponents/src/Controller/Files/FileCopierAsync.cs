/*
 * Copies one file to another path in 64 KB chunks on a thread-pool thread, while the calling
 * thread blocks in ExecuteFileCopy until the copy ends. The worker raises ProgressChanged after
 * each chunk and FileCopyErrorOccurred on failure, both on the pool thread, then signals a
 * ManualResetEvent. The caller then raises FileCopyCancelled, after deleting the partial file, if
 * Abort was called, or FileCopyFinished if neither error nor cancel occurred. Abort only sets a
 * flag polled before each chunk, so it must come from another thread or a ProgressChanged handler.
 */
using System;
using System.Data.Odbc;
using System.IO;
using System.Threading;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Controller.Files
{
    public class FileCopierAsync
    {
        const int MAX_READ_BUFFER_SIZE = 1024 * 64;

        String _sourceFilePath;
        String _destFilePath;

        /// <summary>
        /// Created fresh by each ExecuteFileCopy call and closed after the wait. The worker sets it
        /// in its finally block, so the caller is released on success, error, early return or
        /// cancel.
        /// </summary>
        ManualResetEvent _handle;

        /// <summary>
        /// Written by the worker and read by ExecuteFileCopy after the wait to decide whether
        /// FileCopyFinished fires.
        /// </summary>
        Boolean _errorOccurred;
        /// <summary>
        /// Set by Abort; the worker checks it before each chunk, and ExecuteFileCopy reads it
        /// afterwards. Neither flag is reset, so a later ExecuteFileCopy on an aborted instance
        /// also ends as cancelled.
        /// </summary>
        Boolean _operationCancelled;

        public event EventHandler<FileCopyProgressChangedEventArgs> ProgressChanged;
        public event EventHandler<FileCopyErrorArgs> FileCopyErrorOccurred;
        public event EventHandler FileCopyFinished;
        public event EventHandler FileCopyCancelled;

        public String SourceFilePath
        {
            get { return _sourceFilePath; }
        }

        public String DestionFilePath
        {
            get { return _destFilePath; }
        }

        public FileCopierAsync(String sourceFilePath, String destFilePath)
        {
            _sourceFilePath = sourceFilePath;
            _destFilePath = destFilePath;
        }

        ~FileCopierAsync()
        {
        }

        #region "Public Methods"
        public void ExecuteFileCopy()
        {
            // The handle must exist before the work item is queued, because the worker's finally
            // block only sets it when it is non-null.
            _handle = new ManualResetEvent(false);

            ThreadPool.QueueUserWorkItem(DoFileCopy);

            _handle.WaitOne();
            _handle.Close();

            // Removes whatever partial destination the worker left. A failed delete is only
            // logged, and FileCopyCancelled still fires.
            if (_operationCancelled)
            {
                try
                {
                    if (File.Exists(_destFilePath))
                    {
                        File.Delete(_destFilePath);
                    }
                }
                catch (Exception ex)
                {
                    LoggerManager<CvLogger>.RecordMessage(ex, null, "{3954715D-12F8-41BB-85B9-A1EDC5EF2A13}");
                }

                OnFileCopyCancelled(EventArgs.Empty);
            }

            // FileCopyFinished fires only when the copy neither failed nor was cancelled.
            if (!_errorOccurred && !_operationCancelled)
            {
                OnFileCopyFinished(EventArgs.Empty);
            }
        }

        public void Abort()
        {
            _operationCancelled = true;
        }
        #endregion

        #region "Private Methods"
        private void DoFileCopy(Object state)
        {
            try
            {
                // A null or empty path is reported as an error without touching either file; the
                // finally block still releases the waiting caller.
                if (String.IsNullOrEmpty(_sourceFilePath) || String.IsNullOrEmpty(_destFilePath))
                {
                    _errorOccurred = true;

                    FileCopyErrorArgs errorArgs = new FileCopyErrorArgs();
                    errorArgs.Message = "Invalid file path.";

                    OnFileCopyErrorOccurred(errorArgs);
                    return;
                }

                using (FileStream fsSource = new FileStream(_sourceFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    using (BinaryReader bReader = new BinaryReader(fsSource))
                    {
                        Int64 totalSizeToCopy = fsSource.Length;
                        Byte[] bytesRead = new Byte[MAX_READ_BUFFER_SIZE];

                        // FileMode.Create truncates an existing destination. For an empty source
                        // the loop never runs, so a zero-length file is left and FileCopyFinished
                        // fires with no progress event.
                        using (FileStream fsDest = new FileStream(_destFilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite))
                        {
                            Int64 totalBytesCopied = 0;
                            while (totalBytesCopied < totalSizeToCopy)
                            {
                                // cancelled by user?
                                if (_operationCancelled)
                                {
                                    break;  // break out while loop, cleanup below.
                                }

                                // Full 65,536-byte chunks are copied while at least that much
                                // remains. The last chunk takes the remainder and sets the count
                                // to the file length, which ends the loop.
                                if ((totalSizeToCopy - totalBytesCopied) >= MAX_READ_BUFFER_SIZE)
                                {
                                    // read specified size from source file.
                                    bytesRead = bReader.ReadBytes(MAX_READ_BUFFER_SIZE);

                                    // write to destination file
                                    fsDest.Write(bytesRead, 0, MAX_READ_BUFFER_SIZE);

                                    totalBytesCopied += MAX_READ_BUFFER_SIZE;
                                }
                                else
                                {
                                    // read all data left in the source file.
                                    bytesRead = bReader.ReadBytes((Int32)(totalSizeToCopy - totalBytesCopied));

                                    // write to destination file
                                    fsDest.Write(bytesRead, 0, (Int32)(totalSizeToCopy - totalBytesCopied));

                                    totalBytesCopied = totalSizeToCopy;
                                }       // end if

                                if (totalSizeToCopy > 0)
                                {
                                    // report progress
                                    Int32 progressPercentage = Convert.ToInt32((totalBytesCopied * 100) / totalSizeToCopy);

                                    FileCopyProgressChangedEventArgs progressArgs = new FileCopyProgressChangedEventArgs();
                                    
                                    progressArgs.BytesCopied = totalBytesCopied;
                                    progressArgs.TotalBytesToCopy = totalSizeToCopy;
                                    progressArgs.ProgressPercentage = progressPercentage;

                                    OnProgressChanged(progressArgs);
                                }
                            }   // end while
                        }   // using FileStream fsDest
                    }   // using BinaryReader bReader
                }   // using fsSource
            }
            catch (Exception ex)
            {
                // The using blocks have already closed both streams by this point, so the partial
                // destination can be deleted before the error is reported with the source's file
                // name.
                _errorOccurred = true;

                // delete file on failure, log exception
                try
                {
                    if (File.Exists(_destFilePath))
                    {
                        File.Delete(_destFilePath);
                    }
                }
                catch (Exception ex2)
                {
                    LoggerManager<CvLogger>.RecordMessage(ex2, null, "{56131460-F597-401F-9FC1-913DC37241B3}");
                }

                // fire error event
                FileCopyErrorArgs errorArgs=new FileCopyErrorArgs();
                errorArgs.Error = ex;
                errorArgs.Message=String.Format("Failed to copy file - {0}", Path.GetFileName(_sourceFilePath));

                OnFileCopyErrorOccurred(errorArgs);
            }
            finally
            {
                // to notify that operation is done!
                if (_handle !=null)
                {
                    // Releases ExecuteFileCopy. It runs after any error event, so that handler has
                    // returned before the caller continues.
                    _handle.Set();
                }
            }
        }   // end method DoFileCopy

        /// <summary>
        /// Each On... method calls its handlers on whichever thread invokes it, and does nothing
        /// when no handler is attached.
        /// </summary>
        protected void OnProgressChanged(FileCopyProgressChangedEventArgs e)
        {
            if (ProgressChanged!=null)
            {
                ProgressChanged.Invoke(this, e);
            }
        }

        protected void OnFileCopyErrorOccurred(FileCopyErrorArgs e)
        {
            if (FileCopyErrorOccurred != null)
            {
                FileCopyErrorOccurred.Invoke(this, e);
            }
        }

        protected void OnFileCopyFinished(EventArgs e)
        {
            if (FileCopyFinished != null)
            {
                FileCopyFinished.Invoke(this, e);
            }
        }

        protected void OnFileCopyCancelled(EventArgs e)
        {
            if (FileCopyCancelled != null)
            {
                FileCopyCancelled.Invoke(this, e);
            }
        }
        #endregion
    }
}
