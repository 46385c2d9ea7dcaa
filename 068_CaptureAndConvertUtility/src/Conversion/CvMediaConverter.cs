/*
 * Runs one media file conversion on a background thread and reports the outcome through the base
 * converter's finished and aborted events. Start checks the source file, stops and joins any
 * earlier worker, deletes the old destination and launches ConvertToWmv. ConvertToWmv builds a
 * ConversionContext from the user-set properties, has a factory-made IVideoConverter write into a
 * per-instance temp folder, then moves the result to DestinationFilePath. The converter reports
 * progress back through this object's IProgressMonitor members, which Progress reads. Failures are
 * caught on the worker and turned into user-facing CvDvrError messages in OnProcedureAborted, and
 * Dispose releases the graph and temp files.
 */
using System;
using CaptureAndConvert;
using CaptureAndConvert.Graphs;
using CaptureAndConvert.ManagedDirectShowLight;
using ElvaRia.Upload.Components.Conversion;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using System.Threading;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Reflection;
using System.Diagnostics;
using System.ComponentModel.Design;
using ElvaRia.Components.MediaEditor;
using ElvaRia.Components.MediaEditor.VideoConversion;
namespace CaptureAndConvertUtility.Conversion
{
    /// <summary>
    /// Acts both as the converter driven by callers and as the progress sink handed to the video
    /// converter, so the worker thread writes the IProgressMonitor values that other threads read
    /// through Progress and IsPreProcessCompleted.
    /// </summary>
    class CvMediaConverter : CvConverter, IProgressMonitor
    {
        #region IProgressMonitor members

        int IProgressMonitor.Minimum
        {
            get
            {
                return _minimum;
            }

            set
            {
                _minimum = value;
            }
        }
        /// <summary>
        /// Lower bound of the progress range; together with _maximum it defaults to 0..100 until
        /// the converter sets its own range.
        /// </summary>
        int _minimum = 0;

        int IProgressMonitor.Maximum
        {
            get
            {
                return _maximum;
            }

            set
            {
                _maximum = value;
            }
        }
        int _maximum = 100;

        int IProgressMonitor.Value
        {
            get { return _value; }
            // The converter writes this from the worker thread. Each write also calls Set on
            // hdlSignal, so the signal is raised for every progress update and not only at the
            // end.
            set
            {
                _value = value;
                hdlSignal.Set();
            }
        }
        int _value;

        #endregion

        #region const variable

        private const bool HIGH_QUALITY_CONVERTION = true;

        /// <summary>
        /// Lowest user bitrate passed on to the converter. ConvertToWmv drops smaller values,
        /// including the default 0, so the converter picks its own bitrate.
        /// </summary>
        private const int MIN_USER_VIDEO_BITRATE_KBPS = 300;
        private string strProfileFilePath;
        private const string MEDIA_SOURCE_FILE_EXTENSION_AVI = ".avi";
        private const string MEDIA_SOURCE_FILE_EXTENSION_WMV = ".wmv";
        private const string MEIDA_SOURCE_FILE_EXTENSION_ASF = ".asf";
        private const string MEDIA_SOURCE_FILE_EXTENSION_MPG = ".mpg";
        private const string MEDIA_SOURCE_FILE_EXTENSION_MPEG = ".mpeg";

        #endregion


        #region private variables
        /// <summary>
        /// Progress-update lock: 0 means free and 1 means held. Only BeginProgressUpdate and
        /// EndProgressUpdate change it, and always atomically.
        /// </summary>
        private int intProgressLock = 0;
        /// <summary>
        /// Per-instance token that BeginProgressUpdate hands out and EndProgressUpdate requires
        /// back before it releases the lock.
        /// </summary>
        private string strUpdateStamp;
        private ConvertGraph hdlCntConversionGraph = null;
        /// <summary>
        /// Worker thread running ConvertToWmv; Stop and WaitForFinish act on it and Start replaces
        /// it.
        /// </summary>
        private Thread hdlThdProcess = null;
        private CvTempFileController hdlCtrlTmpFile;
        #endregion
        #region public properties
        public double Progress
        {
            get
            {
                if (this.hdlCntConversionGraph == null)
                {
                    // While no graph is held, progress is the position of Value within the range
                    // as a fraction, e.g. Minimum 0, Maximum 100 and Value 40 give 0.4. If Maximum
                    // equals Minimum, the double division gives NaN or infinity rather than
                    // throwing.
                    return (Convert.ToDouble(_value) - Convert.ToDouble(_minimum)) / (Convert.ToDouble(_maximum) - Convert.ToDouble(_minimum));
                }
                else
                {
                    return this.hdlCntConversionGraph.Progress;
                }
            }
        }

        /// <summary>
        /// Pre-processing is over once the converter has reported progress past Minimum.
        /// </summary>
        public bool IsPreProcessCompleted
        {
            get { return _value > _minimum; }
        }

        // The path of the file that contains the profile information
        //
        public string ProfileFilePath
        {
            set
            {
                // Null is stored as an empty string. Any other value is resolved by
                // Path.GetFullPath against the current directory, so an empty or invalid path
                // throws here instead of being stored.
                strProfileFilePath = (value == null) ? String.Empty : Path.GetFullPath(value);
            }

            get
            {
                return strProfileFilePath;
            }
        }

        // The application source type for converter. It decides what kind of video we generate as output
        // with the applicationSource
        //
        public ApplicationSource ProfileType
        {
            set;
            get;
        }

        public int UserVideoBitrateKBPS
        {
            get;
            set;
        }

        public ConversionStrategy UserConversionStrategy { get; set; }

        public ElvaRia.Components.ProfileManager.Profiles? UserProfileValue { get; set; }

        public MP4Profiles? Mp4Profile { get; set; }

        public H264Encoder? H264Encoder { get; set; }

        #endregion
        #region Constructor/Destructor
        public CvMediaConverter()
        {
            try
            {
                intProgressLock = 0;
                // A fresh GUID per instance, so a stamp from one converter never unlocks another.
                strUpdateStamp = System.Guid.NewGuid().ToString();
                strProfileFilePath = String.Empty;
                hdlThdProcess = null;
                this.hdlCntConversionGraph = null;
                this.ProfileType = ApplicationSource.UI;
                // A new GUID in the folder name gives each converter instance its own temp
                // subfolder, so the temp files of two converters never collide.
                hdlCtrlTmpFile = new CvTempFileController(Path.Combine(@"ElvaRia\ElvaRia Online\Upload Service\", System.Guid.NewGuid().ToString()));
                this.UserConversionStrategy = ConversionStrategy.SpeedUp;
            }
            catch (ThreadAbortException ex)
            {
                // Thread aborts are passed on. Any other failure is only logged, so the object can
                // exist half-initialised; Dispose and ReleaseResource therefore check
                // hdlCtrlTmpFile for null.
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while initializing a converter.", "{2C85CE83-F240-4430-9D29-B66338C60802}");
            }
        }

        ~CvMediaConverter()
        {
            // The finalizer path still releases the graph and temp files, because Dispose(bool)
            // does its cleanup whatever the value of disposing.
            this.Dispose(false);
        }
        #endregion

        #region Public methods
        public override void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        protected override void Dispose(bool disposing)
        {
            // Cleanup runs only while blDisposed is false; base.Dispose is called in every case.
            if (!this.blDisposed)
            {
                this.ReleaseResource();
                if (hdlCtrlTmpFile != null)
                    hdlCtrlTmpFile.Dispose();
            }
            base.Dispose(disposing);
        }

        public override void Start(object parameter)
        {
            CvEventArgs ev = null;
            try
            {
                // Cleared first so that the finally block stays quiet unless a check or setup step
                // below fails.
                this.blStopping = false;
                ev = new CvEventArgs();

                // Check if the source file exists
                // Don't start the convertion procedure if the file can not be found
                //
                if (this.SourceFilePath.Length == 0)
                    throw new FileNotFoundException("Cannot no file to convert.");
                if (!File.Exists(this.SourceFilePath))
                    throw new FileNotFoundException("Cannot no file to convert.", this.SourceFilePath);

                // Stop the current processing thread
                // 
                this.Stop();
                // Stop only aborts the old worker; Join waits until it has really ended, so two
                // workers never write to the same destination.
                this.WaitForFinish();
                // Stop has just set blStopping to true. Without this reset the finally block would
                // raise an abort event for a successful start, and the next Stop would return at
                // once.
                this.blStopping = false;

                // Delete target file if exists
                //
                CvFileController.DeleteFileIfExists(this.DestinationFilePath);

                // Create temporary directory
                //
                this.CreateTemporaryDirectoryForConversion();

                LoggerManager<CvLogger>.RecordMessage(null, String.Format("Use generic method to convert. File: {0}", this.SourceFilePath), "{397707C7-35F1-419f-953D-719647389551}");

                // From here on ConvertToWmv raises the finished or aborted event on its own, so
                // Start reports only failures that occur before this thread exists.
                this.hdlThdProcess = new Thread(new ThreadStart(this.ConvertToWmv));
                this.hdlThdProcess.Priority = ThreadPriority.Lowest;
                this.hdlThdProcess.Start();
            }
            catch (ThreadAbortException ex)
            {
                this.blStopping = true;
                LoggerManager<CvLogger>.RecordMessage(null, String.Format("Start conversion process is stopped. File: {0}", this.SourceFilePath), "{295E47B5-54FA-4725-8E0C-81397A7C8E9C}");
                ev.Exception = ex;
            }
            catch (Exception ex)
            {
                this.blStopping = true;
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while starting up upload. File: " + this.SourceFilePath, "{6F3B573D-D974-447d-850C-F5B6F85EEBE0}");
                ev.Exception = ex;
            }
            finally
            {
                // blStopping is true only when a catch above ran, so each failed start raises
                // exactly one aborted event, carrying the exception.
                if (this.blStopping)
                    this.OnProcedureAborted(ev);
            }
        }


        public override void Stop()
        {
            // Repeat calls do nothing until Start clears the flag again.
            if (blStopping) return;

            this.blStopping = true;
            if (this.hdlThdProcess != null)
            {
                try
                {
                    // Aborts only a thread that is running, waiting or sleeping. If the thread
                    // changes state between this check and Abort, the ThreadStateException is
                    // logged instead of thrown.
                    if ((this.hdlThdProcess.ThreadState & (System.Threading.ThreadState.Unstarted | System.Threading.ThreadState.Stopped | System.Threading.ThreadState.Aborted)) == 0)
                        this.hdlThdProcess.Abort();
                }
                catch (ThreadAbortException ex)
                {
                    throw ex;
                }
                catch (ThreadStateException ex)
                {
                    LoggerManager<CvLogger>.RecordMessage(ex, null, "{DF06D600-B610-4469-AAB5-56F8603B531F}");
                }
                catch (Exception ex)
                {
                    LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while trying to stop the conversion.", "{8619E3C0-DFD4-4c78-A979-4F93B0C8C2E6}");
                }
            }
        }

        public override void Abort()
        {
            this.Stop();
        }

        /// <summary>
        /// Unregisters the wait on SignalHandle, so a timed-out conversion is not waited for again.
        /// </summary>
        public void CloseHandles()
        {
            if (this.RegisteredWaitHandle != null)
            {
                // Passing null means no wait handle is signalled when the registration is removed.
                this.RegisteredWaitHandle.Unregister(null);
                this.RegisteredWaitHandle = null;
            }
        }

        public override void WaitForFinish()
        {
            // Skipped when called on the worker itself, because a thread joining itself would
            // block forever.
            if (this.hdlThdProcess != null && Thread.CurrentThread != this.hdlThdProcess)
            {
                try
                {
                    // A suspended thread is not joined either, since Join would not return while
                    // it stays suspended.
                    if ((this.hdlThdProcess.ThreadState & (System.Threading.ThreadState.Unstarted | System.Threading.ThreadState.Stopped | System.Threading.ThreadState.Suspended | System.Threading.ThreadState.Aborted)) == 0)
                        this.hdlThdProcess.Join();
                }
                catch (ThreadAbortException ex)
                {
                    throw ex;
                }
                catch (ThreadStateException ex)
                {
                    LoggerManager<CvLogger>.RecordMessage(ex, null, "{2FC4376D-9985-45d7-B77F-B3810C51C7D2}");
                }
                catch (Exception ex)
                {
                    LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while waiting for conversion thread stops.", "{18902D29-F340-4340-B40B-76394A2788FB}");
                    // Unlike a ThreadStateException, any other failure is logged and then rethrown
                    // to the caller.
                    throw ex;
                }
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Worker body. It never throws to its caller: every failure is stored in ev, the converter
        /// is disposed, and then exactly one of OnProcedureFinished or OnProcedureAborted runs on
        /// this thread.
        /// </summary>
        private void ConvertToWmv()
        {
            // Temp. variables
            bool blResult = false;
            CvEventArgs ev = new CvEventArgs();
            IVideoConverter converter = null;

            try
            {
                ConversionContext context = new ConversionContext();
                context.ApplicationSource = ProfileType;
                // One source file, one enabled segment and no split points make this a whole-file
                // conversion without splitting.
                context.EnabledSegments = new bool[] { true };
                context.SourceFileNames = new string[] { this.SourceFilePath };
                context.SplitPoints = new long[0];
                context.UseFrame = false;
                context.TargetDirectory = hdlCtrlTmpFile.TempPath;
                context.Strategy = UserConversionStrategy;
                if (this.UserProfileValue.HasValue)
                    context.SetValue("ProfileValue", this.UserProfileValue.Value);
                // Only bitrates of at least 300 are passed on; for example 250 is ignored, while
                // 300 is sent as "UserVideoBitrateKBPS".
                if (this.UserVideoBitrateKBPS >= MIN_USER_VIDEO_BITRATE_KBPS)
                    context.SetValue("UserVideoBitrateKBPS", this.UserVideoBitrateKBPS);
                if (this.Mp4Profile.HasValue)
                    context.SetValue("Mp4Profile", this.Mp4Profile.Value);
                if (this.H264Encoder.HasValue)
                    context.SetValue("H264Encoder", this.H264Encoder.Value);
                converter = VideoConverterFactory.CreateConverter(context);
                if (converter == null)
                {
                    throw new CvDvrError("Unable to create a conversion instance.");
                }
                var serviceContainer = new ServiceContainer();
                // Registering this object as IProgressMonitor is what routes the converter's
                // progress writes into the Value setter above.
                serviceContainer.AddService(typeof(IProgressMonitor), this);
                serviceContainer.AddService(typeof(ConversionContext), context);
                converter.Run(serviceContainer);
                // A run that stopped with an error may leave a partial output file. It is deleted
                // before throwing, and a failed delete is only logged so the conversion error
                // still reaches ev.
                if (converter.Aborted && converter.HasError)
                {
                    try
                    {
                        if (converter.OutputFileNames != null && converter.OutputFileNames.Length > 0
                            && !String.IsNullOrEmpty(converter.OutputFileNames[0])
                            && File.Exists(converter.OutputFileNames[0]))
                        {
                            File.Delete(converter.OutputFileNames[0]);
                        }
                    }
                    catch (Exception ex)
                    {
                        LoggerManager<CvLogger>.RecordMessage(ex, String.Format("Failed to delete the partially converted file. File: {0}", converter.OutputFileNames[0]), "{CEF30221-2763-419F-AB81-B770CB3D9778}");
                    }
                    throw new CvDvrError("Conversion failed. Please check the log file for more details.");
                }
                // The converter can also finish without reporting an error yet produce nothing;
                // both the empty list and a missing file are treated as failures.
                if (converter.OutputFileNames == null || converter.OutputFileNames.Length < 1)
                {
                    throw new CvDvrError("Conversion failed. The output file is missing, but there is no error reported from the conversion process. Please exam the conversion log for details.");
                }
                string outputFilePath = converter.OutputFileNames[0];
                if (String.IsNullOrEmpty(outputFilePath) || !File.Exists(outputFilePath))
                {
                    throw new CvDvrError("Conversion failed. The output file cannot be found, but there is no error reported from the conversion process. Please exam the conversion log for details.");
                }
                try
                {
                    CvFileController.CreateDirectoryIfNotExists(Path.GetDirectoryName(this.DestinationFilePath));
                    // Start deleted DestinationFilePath before this thread began, so Move does not
                    // meet a file left by an earlier run.
                    File.Move(outputFilePath, this.DestinationFilePath);
                }
                catch (IOException ex)
                {
                    // An IOException is forgiven only when the destination already exists with a
                    // non-zero length. For example, if the destination file is there and
                    // non-empty, the error is logged and success is kept; if it is missing, empty
                    // or cannot be checked, the move fails the conversion.
                    bool isMoveOperationBlockedByPreviousErrors = true;
                    try
                    {
                        FileInfo destFileInfo = new FileInfo(this.DestinationFilePath);
                        if (destFileInfo.Exists && destFileInfo.Length > 0)
                        {
                            LoggerManager<CvLogger>.RecordMessage(ex, "Conversion process was not able to move the converted file to the target location.", "{7DBED6A2-20F1-4FC8-B37F-F072849859DA}");
                            isMoveOperationBlockedByPreviousErrors = false;
                        }
                    }
                    catch (Exception ex1)
                    {
                        LoggerManager<CvLogger>.RecordMessage(ex1, String.Format("Unable to examinate the output file in the destination directory. File: {0}", this.DestinationFilePath), "{141D498A-5043-40AD-A578-30C1C2A80F78}");
                    }
                    if (isMoveOperationBlockedByPreviousErrors)
                        throw new CvDvrError(String.Format("Conversion process was not able to move the converted file to the target location. Error: {0}", ex.Message), ex);
                }
                // The conversion should work successfully if this part of codes can be reached
                // 
                blResult = true;//conversion succeed
            }
            catch (ExternalException ex)
            {
                ev.Exception = ex;
            }
            catch (Exception ex)
            {
                ev.Exception = ex;
            }
            finally
            {
                try
                {
                    // Dispose errors are swallowed so they cannot replace the conversion result or
                    // stop the event below from being raised.
                    if (converter != null)
                        converter.Dispose();
                }
                catch { }
            }

            if (blResult)
                OnProcedureFinished(ev);
            else
                OnProcedureAborted(ev);
        }

        public string BeginProgressUpdate()
        {
            try
            {
                // Atomically takes the lock when it is free. The first caller sees 0 and gets the
                // stamp; every later caller sees 1 and gets null until EndProgressUpdate runs with
                // that stamp.
                int intResult = Interlocked.CompareExchange(ref intProgressLock, 1, 0);
                return (intResult == 0) ? strUpdateStamp : null;
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{6F236371-4E11-4327-AC23-B6D50C2C1540}");
                return null;
            }
        }

        public void EndProgressUpdate(string updateStamp)
        {
            try
            {
                // Null, empty or foreign stamps are ignored, so only the holder of the stamp from
                // BeginProgressUpdate can release the lock.
                if (!String.IsNullOrEmpty(updateStamp) && String.Compare(updateStamp, this.strUpdateStamp, false) == 0)
                    Interlocked.Exchange(ref intProgressLock, 0);
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{C9D975F7-A02C-4fd4-930E-469060E7724E}");
            }
        }

        #endregion

        /// <summary>
        /// Turns the raw failure in the event args into a message for the user before the base
        /// class raises the event; the original exception is logged.
        /// </summary>
        protected override void OnProcedureAborted(EventArgs e)
        {
            CvEventArgs ev = null;
            Exception rootError = null;
            try
            {
                // Arguments that are not CvEventArgs go to the base unchanged through the finally
                // block.
                if (e == null || !(e is CvEventArgs))
                    return;
                ev = (CvEventArgs)e;
                // When only a message was given, it is wrapped as the exception. Otherwise the
                // exception type picks the user text; types not listed here keep their original
                // exception.
                if (ev.Exception == null && !string.IsNullOrEmpty(ev.Message))
                {
                    ev.Exception = new Exception(ev.Message);
                }
                else
                {
                    rootError = ev.Exception;
                    if (rootError is MissingComponentException)
                    {
                        var ex = (MissingComponentException)rootError;
                        ev.Exception = new CvDvrError(String.Format("Missing Component: {0}. Please install the missing component/codec.", ex.MissingComponent));
                    }
                    else if (rootError is UnsupportedSourceException)
                    {
                        var ex = (UnsupportedSourceException)rootError;
                        string sourceFileExt = Path.GetExtension(this.SourceFilePath).Trim('.');
                        ev.Exception = new CvDvrError(String.Format("Conversion failed. File format {0} is not supported.{1}", sourceFileExt, ex.Message));
                    }
                    else if (rootError is RecorderException)
                    {
                        var ex = (RecorderException)rootError;
                        // Matching is done on the lower-cased message, and the checks run in
                        // order, so a message containing "setrange" always gets the duration text
                        // even if its HResult also matches a later branch.
                        string shortMessage = ex.Message.ToLower();
                        string msg = null;
                        if (shortMessage.Contains("setrange"))
                            msg = String.Format("Conversion failed. The duration of this video is not available or it is too short.{0}", ex.Message);
                        else if (ex.HResult == -2147220985 || (shortMessage.Contains("source") && shortMessage.Contains("avi splitter")))
                            msg = String.Format("Conversion failed. This video doesn't have a valid audio stream.{0}", ex.Message);
                        else if (ex.HResult == -2147467259 || (shortMessage.Contains("output") && shortMessage.Contains("pin") && shortMessage.Contains("avi splitter")))
                            msg = String.Format("Conversion failed. This video doesn't have a valid audio stream. {0}", ex.Message);
                        else if (ex.HResult == -2147467262 || shortMessage.Contains("ifilesinkfilter interface"))
                            msg = String.Format("Conversion failed. This video doesn't have a compatible video stream. {0}", ex.Message);
                        // unknown error
                        if (String.IsNullOrEmpty(msg))
                            ev.Exception = new CvDvrError(String.Format("The program cannot convert this video. {0}", ex.Message));
                        else
                            ev.Exception = new CvDvrError(msg);
                    }
                    else if (rootError is CvDvrError)
                    {
                        // A CvDvrError is replaced only when the log file scan finds a clearer
                        // message; otherwise the original error is kept.
                        string msg = this.GetErrorMessageFromLogFile(rootError.Message, LoggerManager<CvLogger>.Logger.LogFilePath);
                        if (!string.IsNullOrEmpty(msg))
                            ev.Exception = new CvDvrError(msg);
                    }
                    else if (rootError is ApplicationException)
                    {
                        ev.Exception = new CvDvrError(rootError.Message);
                    }
                    else if (rootError == null)
                    {
                        ev.Exception = new Exception(rootError.Message);
                    }
                    if (rootError != null)
                        LoggerManager<CvLogger>.RecordMessage(rootError, null, "{FDFF3850-D883-4182-A7FB-A2060BFD4135}");
                }
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{AC44D1E2-9E60-46b0-9529-05641D8702DA}");
            }
            finally
            {
                // The base event is raised in every case, even when the mapping above failed and
                // was logged.
                if (ev == null)
                    base.OnProcedureAborted(e);
                else
                    base.OnProcedureAborted(ev);
            }
        }

        private string GetErrorMessageFromLogFile(string exceptionMsg, string logFilePath)
        {
            try
            {
                if (string.IsNullOrEmpty(exceptionMsg))
                    return null;
                // Only the generic "Unidentified error." text triggers the log scan, and only for
                // a log of at most 10 MB; a missing or larger log gives null.
                if (exceptionMsg.Contains("Unidentified error."))
                {
                    FileInfo fi = new FileInfo(logFilePath);
                    if (fi.Exists && fi.Length <= 10 * 1024 * 1024) // 10MB
                    {
                        // The log is copied to a temp file and the copy is read, so the live log
                        // file is only touched by File.Copy. The copy is left to hdlCtrlTmpFile to
                        // clean up.
                        string tempFile = hdlCtrlTmpFile.GetTempFile(Path.GetExtension(fi.FullName), true);
                        File.Copy(fi.FullName, tempFile);
                        using (FileStream fs = new FileStream(tempFile, FileMode.Open, FileAccess.Read)) 
                        {
                            using (StreamReader read = new StreamReader(fs))
                            {
                                // For example, a log that contains "SetRange failed" turns an
                                // unidentified error into the message that the video duration is
                                // missing or too short.
                                if (read.ReadToEnd().Contains("SetRange failed"))
                                    return String.Format("Conversion failed. The duration of this video is not available or it is too short.\r\n\r\n");
                            }
                        }
                    }
                }
                return null;
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{353D88E9-A76C-42A4-ABA1-302E92E06089}");
                return null;
            }
        }

        /// <summary>
        /// Stops and disposes the held graph through its concrete type when it is one of the three
        /// known types, and otherwise through the base type.
        /// </summary>
        private bool DisposeConversionGraph()
        {
            AVI2WMVConvertGraph aviGraph = null;
            MPEG2WMVConvertGraph mpgGraph = null;
            WMV2WMVConvertGraph wmvGraph = null;
            try
            {
                if (this.hdlCntConversionGraph == null) 
                    return true;
                try
                {
                    if (this.hdlCntConversionGraph is AVI2WMVConvertGraph)
                        aviGraph = (AVI2WMVConvertGraph)this.hdlCntConversionGraph;
                    else if (this.hdlCntConversionGraph is MPEG2WMVConvertGraph)
                        mpgGraph = (MPEG2WMVConvertGraph)this.hdlCntConversionGraph;
                    else if (this.hdlCntConversionGraph is WMV2WMVConvertGraph)
                        wmvGraph = (WMV2WMVConvertGraph)this.hdlCntConversionGraph;
                    if (aviGraph != null)
                    {
                        aviGraph.Stop();
                        // The wait loops have no time limit, so this call returns only once the
                        // graph reports Disposed, polling every 500 ms and then every 2 s.
                        while (aviGraph.State == GraphState.Disposing)
                        {
                            Thread.Sleep(500);
                        }
                        aviGraph.Dispose();
                        while (aviGraph.State != GraphState.Disposed)
                        {
                            Thread.Sleep(2000);
                        }
                    }
                    else if (mpgGraph != null)
                    {
                        mpgGraph.Stop();
                        while (mpgGraph.State == GraphState.Disposing)
                        {
                            Thread.Sleep(500);
                        }
                        mpgGraph.Dispose();
                        while (mpgGraph.State != GraphState.Disposed)
                        {
                            Thread.Sleep(2000);
                        }
                    }
                    else if (wmvGraph != null)
                    {
                        wmvGraph.Stop();
                        while (wmvGraph.State == GraphState.Disposing)
                        {
                            Thread.Sleep(500);
                        }
                        wmvGraph.Dispose();
                        while (wmvGraph.State != GraphState.Disposed)
                        {
                            Thread.Sleep(2000);
                        }
                    }
                    else
                    {
                        this.hdlCntConversionGraph.Stop();
                        while (this.hdlCntConversionGraph.State == GraphState.Disposing)
                        {
                            Thread.Sleep(500);
                        }
                        this.hdlCntConversionGraph.Dispose();
                        while (this.hdlCntConversionGraph.State != GraphState.Disposed)
                        {
                            Thread.Sleep(2000);
                        }
                    }
                }
                catch (ThreadAbortException ex)
                {
                    throw ex;
                }
                catch (Exception ex)
                {
                    LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while trying to stop conversion graph in disposing graph procedure.", "{9B75B8B8-0E83-47cb-A0DB-37B7DD89F396}");
                }

                // Errors while stopping the graph are logged but still count as success; only an
                // error outside that block returns false.
                return true;
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, String.Format("Error occurred while disposing conversion graph. File: {0}", SourceFilePath), "{59291858-CF2D-4ab9-8AC2-C4D2D0AF7BEF}");
                return false;
            }
            finally
            {
                // The field is cleared even when disposal failed, so Progress falls back to the
                // IProgressMonitor values and the graph is never disposed twice.
                this.hdlCntConversionGraph = null;
            }
        }

        private void ReleaseResource()
        {
            try
            {
                // The graph is released before the temp files are cleared. Any error is logged
                // rather than thrown, so Dispose continues to the base class.
                this.DisposeConversionGraph();
                if (hdlCtrlTmpFile != null)
                    hdlCtrlTmpFile.ClearTempFiles();
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while releasing temporary resources", "{F4A1583C-68A7-48f8-B79D-72F66B18DD86}");
            }
        }

        private void CreateTemporaryDirectoryForConversion()
        {
            // Makes sure the shared ElvaRia\Temp folder exists under the system temp path before
            // each new worker starts.
            CvFileController.CreateDirectoryIfNotExists(Path.Combine(Path.GetTempPath(), @"ElvaRia\Temp\"));
        }
    }
}
