/*
 * Runs one media file conversion at a time through an external converter that subclasses create,
 * and turns that converter's signals and events into progress, reports and logs on the shared
 * FileConversionPara. ConvertFile resolves the source, destination and checksum, builds the
 * converter and tags it with the para. It then registers a thread-pool wait for progress updates,
 * hooks the aborted and finished events, starts the converter and blocks until it finishes.
 * Afterwards it waits until one of the two event handlers has marked the converter as Handled, and
 * only then reads the result back into the para. The source file is deleted afterwards whether or
 * not the conversion succeeded.
 */
using System;
using System.IO;
using System.Threading;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Accelerate.Extensions;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    abstract class AlternativeFileConverter : IDisposable, IServiceProvider, ElvaRia.Upload.Accelerate.IFileConverter
    {
        /// <summary>
        /// Used as the timeout of the thread-pool wait. Because that wait is registered with
        /// executeOnlyOnce set to false, the callback also fires every 180000 ms with no signal,
        /// and those calls change nothing.
        /// </summary>
        const int MEDIA_CONVERSION_TIMEOUT = 180000; // 3 min
        /// <summary>
        /// Upper bound on how long ConvertSourceToDestination polls for Handled after WaitForFinish
        /// returns.
        /// </summary>
        const int MEDIA_CONVERSION_EVENT_HANDLING_TIMEOUT = 15 * 60 * 1000; // 15 min
        const int MEDIA_CONVERSION_EVENT_HANDLING_WAIT_INTERVAL = 250; // 0.25 sec

        /// <summary>
        /// Set once Dispose has run, so later Dispose calls, including the one from the finalizer,
        /// do nothing.
        /// </summary>
        bool disposed;
        /// <summary>
        /// Built on the parent provider, so GetService&lt;T&gt; calls such as ILogWriter and
        /// ISyncReportManager are answered by the parent unless a service is added here.
        /// </summary>
        ServiceContainer services;
        /// <summary>
        /// Read once per process by the static constructor and shared by every instance. When it is
        /// empty or the directory does not exist, ExportInvalidFile copies nothing.
        /// </summary>
        static string invalidFileExportDirPath;
        /// <summary>
        /// Converters currently inside ConvertSourceToDestination, guarded by locking the list
        /// itself, so Dispose can tear down conversions that are still running.
        /// </summary>
        List<CvMediaConvertAlternative> runningConverters;
        Dictionary<FileConversionPara, AutoResetEvent> handlingList;

        /// <summary>
        /// Called once per ConvertFile, after the source has been fetched and the destination's
        /// parent directory created. destinationFilePath is null when the para carries none, and
        /// the returned converter is disposed by the caller's using block.
        /// </summary>
        abstract protected CvMediaConvertAlternative CreateAlternativeConverter(FileConversionPara para,
           string sourceFilePath, string destinationFilePath, Guid checksum);
        /// <summary>
        /// Subclass hook run by the finished handler only when the converter's output file exists
        /// and is longer than zero bytes. If it throws, the error is logged and the state is not
        /// set to Completed.
        /// </summary>
        abstract protected void ProcessFileWhenComplete(CvMediaConvertAlternative converter);

        static AlternativeFileConverter()
        {
            invalidFileExportDirPath = ElvaRia.Upload.Accelerate.Properties.Settings.Default.InvalidFileExportDirPath;
        }

        public AlternativeFileConverter(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            runningConverters = new List<CvMediaConvertAlternative>();
            handlingList = new Dictionary<FileConversionPara, AutoResetEvent>();
        }

        ~AlternativeFileConverter()
        {
            Dispose(false);
        }

        /// <summary>
        /// Not read here. Subclasses decide whether to pass it to the converter they create;
        /// DvcVc1FileConverter does so only when it is non-empty.
        /// </summary>
        public string ExecutableDirPath { get; set; }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The finalizer and Dispose() take the same path. Each step has its own empty catch, so a
        /// failure while disposing converters still lets the container be disposed and the flag be
        /// set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            try
            {
                DisposeAllConverters();
            }
            catch
            {
            }

            try
            {
                services.Dispose();
            }
            catch
            {
            }

            disposed = true;
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        #endregion

        #region IFileConvert Members

        void IFileConverter.ConvertFile(FileConversionPara para)
        {
            if (para.FileInfo == null)
                throw new ArgumentException("no file info is provided.");

            ConvertSourceToDestination(para);
        }

        #endregion

        /// <summary>
        /// Step order matters. Tag is set before the wait is registered and the handlers are
        /// attached before Start, so the callback and handlers can always read the para.
        /// WaitForFinish alone is not enough: the handlers set Handled in their finally blocks, and
        /// TryAssignConvertedFileToPara runs only after that or after the 15-minute limit. Any
        /// exception from the earlier steps propagates to the caller, but the finally block still
        /// deletes the source file, even when the caller supplied that path itself.
        /// </summary>
        void ConvertSourceToDestination(FileConversionPara para)
        {
            string sourceFilePath = null;
            string destinationFilePath = null;
            Guid sourceFileChecksum = default(Guid);

            try
            {
                sourceFilePath = GetSourceFile(para);
                destinationFilePath = GetDestinationFilePath(para);
                sourceFileChecksum = GetSourceFileChecksum(para);

                using (CvMediaConvertAlternative converter = CreateAlternativeConverter(para, 
                    sourceFilePath, destinationFilePath, sourceFileChecksum))
                {
                    // add converter to the container
                    try
                    {
                        // Failure to track the converter is ignored; the conversion still runs,
                        // Dispose just won't reach it.
                        AddConverter(converter);
                    }
                    catch
                    {
                    }

                    // set para a tag of the converter
                    converter.Tag = para;

                    // use it to register a callback which handles the files every time when a file completes
                    converter.RegisteredWaitHandle = ThreadPool.RegisterWaitForSingleObject(
                        converter.SignalHandle,
                        new WaitOrTimerCallback(this.WaitForConversionSignalOrTimerCallback),
                        converter, MEDIA_CONVERSION_TIMEOUT, false);

                    // configure event handling
                    converter.ProcedureAborted += new EventHandler(converter_ProcedureAborted);
                    converter.ProcedureFinished += new EventHandler(converter_ProcedureFinished);

                    // start conversion
                    converter.Start(null);

                    // wait for procedure to finish
                    converter.WaitForFinish();

                    // wait for converter event handled
                    WaitForConverterEventHandled(converter);

                    // recovery destination file path
                    TryAssignConvertedFileToPara(converter, para);

                    // remove converter from the container
                    try
                    {
                        RemoveConverter(converter);
                    }
                    catch
                    {
                    }
                }
            }
            finally
            {
                // delete src file
                FileUtil.DeleteFileSilently(sourceFilePath);
            }
        }

        /// <summary>
        /// A path already on the para wins; otherwise FileUtil.GetFile fetches the file described
        /// by para.FileInfo, with this object as its service provider.
        /// </summary>
        string GetSourceFile(FileConversionPara para)
        {
            if (!string.IsNullOrEmpty(para.SourceFilePath))
                return para.SourceFilePath;

            // retrieve original file path
            string sourceFilePath = FileUtil.GetFile(para.FileInfo, this);
            return sourceFilePath;
        }

        /// <summary>
        /// Returns null when the para has no destination, which leaves the output location to the
        /// converter. Otherwise it creates the missing parent folder before returning the path
        /// unchanged.
        /// </summary>
        string GetDestinationFilePath(FileConversionPara para)
        {
            if (string.IsNullOrEmpty(para.DestinationFilePath))
                return null;

            // create destination parent directory

            string parentDirPath = Path.GetDirectoryName(para.DestinationFilePath);
            if (!Directory.Exists(parentDirPath))
                Directory.CreateDirectory(parentDirPath);

            return para.DestinationFilePath;
        }

        void SetDestinationFilePath(FileConversionPara para, string destinationFilePath)
        {
            para.DestinationFilePath = destinationFilePath;
        }

        Guid GetSourceFileChecksum(FileConversionPara para)
        {
            Guid fileChecksum = para.FileInfo.Checksum;
            return fileChecksum;
        }

        /// <summary>
        /// Copies the converter's output path back only when the para had no destination of its own
        /// and that output exists. For example, a para with DestinationFilePath null and an
        /// existing converter output ends with the converter's path; a para that already named a
        /// destination is left untouched. The caller ignores the bool result.
        /// </summary>
        bool TryAssignConvertedFileToPara(CvMediaConvertAlternative converter, FileConversionPara para)
        {
            string destinationFilePath = GetDestinationFilePath(para);

            if (File.Exists(converter.DestinationFilePath) && string.IsNullOrEmpty(destinationFilePath))
            {
                SetDestinationFilePath(para, converter.DestinationFilePath);
                return true;
            }

            return false;
        }
        
        void AddConverter(CvMediaConvertAlternative converter)
        {
            lock (runningConverters)
            {
                runningConverters.Add(converter);    
            }
        }

        void RemoveConverter(CvMediaConvertAlternative converter)
        {
            lock (runningConverters)
            {
                runningConverters.Remove(converter);
            }
        }

        /// <summary>
        /// Iterates a snapshot from ToArray, because RemoveConverter changes the list during the
        /// loop. Dispose and removal failures are swallowed per converter so one bad converter does
        /// not stop the rest.
        /// </summary>
        void DisposeAllConverters()
        {
            foreach (CvMediaConvertAlternative converter in runningConverters.ToArray())
            {
                try
                {
                    converter.Dispose();
                }
                catch
                {
                }

                try
                {
                    RemoveConverter(converter);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread each time the converter's SignalHandle is signalled. The
        /// state reads Analyzing until IsPreProcessCompleted turns true and Converting after that,
        /// and Percentage is copied from converter.Progress. Timeouts are ignored. Other exceptions
        /// are logged rather than thrown, since nothing would catch them on a pool thread, but a
        /// thread abort is rethrown.
        /// </summary>
        void WaitForConversionSignalOrTimerCallback(object state, bool timeout)
        {
            try
            {
                if (!timeout)
                {
                    CvMediaConvertAlternative converter = (CvMediaConvertAlternative)state;
                    FileConversionPara para = (FileConversionPara)converter.Tag;
                    FileConversionProgress progressInfo = para.ProgressInfo;

                    if (!converter.IsPreProcessCompleted)
                    {
                        progressInfo.ConversionState = FileConversionStates.Analyzing;
                    }
                    else
                    {
                        progressInfo.ConversionState = FileConversionStates.Converting;
                    }

                    progressInfo.Percentage = converter.Progress;
                }
            }
            catch (ThreadAbortException e)
            {
                throw e;
            }
            catch (Exception e)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(e, null, "{E3714941-2092-4AD7-AA1F-AD1FD7021CFA}");
            }
        }

        /// <summary>
        /// Handles failure and cancellation. A ThreadAbortException or OperationCanceledException
        /// marks the para Cancelled and anything else marks it Aborted; the log path and exception
        /// are recorded either way. The handler then logs the error, copies the source into the
        /// invalid-file directory and saves a failure report. Its finally block deletes any partial
        /// output and sets Handled, which ends the caller's polling.
        /// </summary>
        void converter_ProcedureAborted(object sender, EventArgs e)
        {
            CvMediaConvertAlternative converter = null;
            FileConversionPara fcPara = null;

            converter = (CvMediaConvertAlternative)sender;

            if (converter == null)
                return;

            fcPara = (FileConversionPara)converter.Tag;

            if (fcPara == null)
                return;

            FileConversionProgress progressInfo = fcPara.ProgressInfo;

            try
            {
                // get exception information
                CvEventArgs routedEArgs = (CvEventArgs)e;
                Exception exception = routedEArgs.Exception;

                progressInfo.LogFilePath = converter.LogFilePath;
                progressInfo.Exception = exception;

                // set progress state
                if (exception is ThreadAbortException || exception is OperationCanceledException)
                {
                    progressInfo.ConversionState = FileConversionStates.Cancelled;
                }
                else
                {
                    progressInfo.ConversionState = FileConversionStates.Aborted;
                }

                // get a logwriter
                ILogWriter logWriter = this.GetService<ILogWriter>();

                // write message into file
                logWriter.WriteError(exception,
                    string.Format("An error occurred while converting file. {0}", fcPara.FileInfo.FileUri.AbsoluteUri),
                    "{AC70CB47-BC14-44E1-AA5F-921A638FE701}");

                try
                {
                    // export the source file into error directory
                    ExportInvalidFile(fcPara, converter.SourceFilePath, invalidFileExportDirPath);
                }
                catch
                {
                }

                // save report
                SaveFailReport(fcPara, exception);
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(ex, null, "{117A134D-F6E1-465E-82B1-2D79841AC9C6}");
            }
            finally
            {
                if (converter != null)
                {
                    // delete destination file
                    try
                    {
                        if (!string.IsNullOrEmpty(converter.DestinationFilePath)
                            && File.Exists(converter.DestinationFilePath))
                        {
                            File.Delete(converter.DestinationFilePath);
                        }
                    }
                    catch
                    {
                    }

                    // Set last, after the partial output is removed, so the caller never sees
                    // Handled while the output file is still being deleted.
                    converter.Handled = true;
                }
            }
        }

        /// <summary>
        /// Treats a missing output or one of 0 bytes as Aborted with a descriptive exception, even
        /// though the converter reported success. Only a non-empty output runs
        /// ProcessFileWhenComplete, sets Percentage to 1 and the state to Completed, and saves a
        /// success report.
        /// </summary>
        void converter_ProcedureFinished(object sender, EventArgs e)
        {
            CvMediaConvertAlternative converter = null;
            FileConversionPara fcPara = null;

            try
            {
                converter = (CvMediaConvertAlternative)sender;
                fcPara = (FileConversionPara)converter.Tag;

                FileConversionProgress progressInfo = fcPara.ProgressInfo;
                string destinationFilePath = converter.DestinationFilePath;
                FileInfo destinationFileInfo = new FileInfo(destinationFilePath);

                if (!destinationFileInfo.Exists)
                {
                    progressInfo.ConversionState = FileConversionStates.Aborted;
                    progressInfo.Exception = new FileNotFoundException(string.Format("cannot find the converted file. {0}",
                        fcPara.FileInfo.FileUri.AbsoluteUri));
                }
                else if (destinationFileInfo.Length <= 0)
                {
                    progressInfo.ConversionState = FileConversionStates.Aborted;
                    progressInfo.Exception = new Exception(string.Format("converted file size is 0. {0}",
                        fcPara.FileInfo.FileUri.AbsoluteUri));
                }
                else
                {
                    ProcessFileWhenComplete(converter);

                    // report convert success
                    progressInfo.Percentage = 1;
                    progressInfo.ConversionState = FileConversionStates.Completed;                  
                }

                if (progressInfo.ConversionState == FileConversionStates.Completed)
                    SaveSuccessReport(fcPara);
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(ex, null, "{FFFEFA9B-BFC6-4F9A-9764-97EDA880FCF4}");
            }
            finally
            {
                if (converter != null)
                {
                    converter.Handled = true;
                }
            }
        }

        /// <summary>
        /// Always sleeps at least once, even when Handled is already true. Polling every 250 ms,
        /// the loop exits on Handled or after the counter passes 900000 ms, which is 3601 sleeps or
        /// about 15 minutes plus one interval. Reaching the limit is not reported; the caller
        /// simply continues.
        /// </summary>
        void WaitForConverterEventHandled(CvHomeConverter converter)
        {
            int milliseconds = 0;

            try
            {
                if (converter == null)
                    return;

                do
                {
                    Thread.Sleep(MEDIA_CONVERSION_EVENT_HANDLING_WAIT_INTERVAL);
                    milliseconds += MEDIA_CONVERSION_EVENT_HANDLING_WAIT_INTERVAL;
                }
                while (milliseconds <= MEDIA_CONVERSION_EVENT_HANDLING_TIMEOUT &&
                    !converter.Handled);
            }
            catch (ThreadAbortException e)
            {
                throw e;
            }
            catch (Exception e)
            {
                ILogWriter logWriter = this.GetService<ILogWriter>();
                logWriter.WriteError(e, null, "{AA5E21A5-1201-4A2E-B7EF-C38C3DD8EDA8}");
            }
        }

        bool AquireHandling(FileConversionPara para)
        {
            bool result = true;

            if (para == null)
                return result;

            try
            {
                AutoResetEvent handlingEvent = null;

                lock (handlingList)
                {
                    if (handlingList.ContainsKey(para))
                    {
                        handlingEvent = handlingList[para];
                        return false;
                    }

                    handlingEvent = new AutoResetEvent(true);
                    handlingList.Add(para, handlingEvent);
                }

                result = handlingEvent.WaitOne();
            }
            catch
            {
                result = false;
            }

            return result;
        }

        void ReleaseHandling(FileConversionPara para)
        {
            if (para == null)
                return;

            lock(handlingList)
            {
                if (handlingList.ContainsKey(para))
                {
                    AutoResetEvent handlingEvent = handlingList[para];
                    handlingEvent.Set();
                }
            }
        }

        void RemoveHandling(FileConversionPara para)
        {
            if (para == null)
                return;

            lock(handlingList)
            {
                if (handlingList.ContainsKey(para))
                {
                    AutoResetEvent handlingEvent = handlingList[para];
                    handlingEvent.Close();
                    handlingList.Remove(para);
                }
            }
        }

        /// <summary>
        /// The copy is named after the file's checksum in upper case plus the source file's
        /// extension. For example, a source named clip.avi gives a name ending in .avi. An earlier
        /// copy with the same name is overwritten.
        /// </summary>
        void ExportInvalidFile(FileConversionPara para, string sourceFilePath, string destinationDirPath)
        {
            if (string.IsNullOrEmpty(destinationDirPath) || !Directory.Exists(destinationDirPath))
                return;

            string destinationFileName = para.FileInfo.Checksum.ToUpper() + Path.GetExtension(sourceFilePath);
            string destinationFilePath = Path.Combine(destinationDirPath, destinationFileName);
            File.Copy(sourceFilePath, destinationFilePath, true);
        }

        /// <summary>
        /// Skipped silently when there is no file info or the chapter id is 0 or less. The message
        /// carries the exception text when there is one, for example "Conversion failed. " followed
        /// by that message.
        /// </summary>
        void SaveFailReport(FileConversionPara para, Exception conversionEx)
        {
            RepositoryFileInfo repFileInfo = para.FileInfo;

            if (repFileInfo == null)
                return;

            int chapterId = repFileInfo.GetChapterId();

            if (chapterId <= 0)
                return;

            string message = null;

            if (conversionEx != null)
            {
                message = string.Format("Conversion failed. {0}", conversionEx.Message);
            }
            else
            {
                message = "Conversion failed.";
            }

            FileResolutions? fileResolution = new FileResolutions?(repFileInfo.GetFileResolution());

            if (!fileResolution.HasValue)
                return;

            SyncReport report = new SyncReport()
            {
                ChapterId = chapterId,
                Message = message,
                ReportType = SyncReportTypes.MediaFileConversionFailed,
                Resolution = fileResolution.Value
            };

            ISyncReportManager reportManager = this.GetService<ISyncReportManager>();
            reportManager.SaveReport(report);
        }

        /// <summary>
        /// Follows the same chapter and resolution rules as SaveFailReport, but saves a success
        /// report type with a null message.
        /// </summary>
        void SaveSuccessReport(FileConversionPara para)
        {
            RepositoryFileInfo repFileInfo = para.FileInfo;

            if (repFileInfo == null)
                return;

            int chapterId = repFileInfo.GetChapterId();

            if (chapterId <= 0)
                return;

            string message = null;

            FileResolutions? fileResolution = new FileResolutions?(repFileInfo.GetFileResolution());

            if (!fileResolution.HasValue)
                return;

            SyncReport report = new SyncReport()
            {
                ChapterId = chapterId,
                Message = message,
                ReportType = SyncReportTypes.MediaFileConversionSucceeded,
                Resolution = fileResolution.Value
            };

            ISyncReportManager reportManager = this.GetService<ISyncReportManager>();
            reportManager.SaveReport(report);
        }
    }
}
