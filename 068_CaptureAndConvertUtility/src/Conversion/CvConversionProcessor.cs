/*
 * Runs one media conversion on the calling thread: it sets up a CvMediaConverter from this
 * object's paths and user options, starts it and blocks until it finishes. While the conversion
 * runs, a thread-pool wait on the converter's signal handle calls back on each signal and after
 * each ConversionTimeout period with no signal. That callback either stops the converter on
 * timeout or turns a changed progress reading into a CvConversionMessage. Abort reports and these
 * messages are binary-serialized and written to the named pipe in NamedPipePath, when one is set.
 * Start, Stop, Abort, WaitForFinish and the callbacks all share the hdlConverter field, which is
 * replaced on every Start.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Principal;
using System.Threading;
using ElvaRia.Components.MediaEditor.VideoConversion;
using ElvaRiaPackageUtil.Log;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.IPC;
using ElvaRia.Components.ProfileManager;
using CaptureAndConvert;

namespace CaptureAndConvertUtility.Conversion
{
    /// <summary>
    /// Represents the CapFo conversion process. 
    /// It invokes CapFo Library to fulfill the conversion.
    /// </summary>
    internal class CvConversionProcessor : CvProcessor
    {
        #region Fields

        private const long DEFAULT_CONVERSION_UPDATE_INTERVAL = 10000000L;               

        private string strSrcFilePath;
        private string strDesFilePath;
        private string strProfileFilePath;
        private string strNamedPipePath;

        /// <summary>
        /// The media converter.
        /// </summary>
        protected CvMediaConverter hdlConverter;

        /// <summary>
        /// Last progress value that produced a message. The timer callback compares each new
        /// reading against it, so repeated equal readings send nothing; Start resets it to 0 for
        /// every run.
        /// </summary>
        private double _oldConversionProgressValue;

        /// <summary>
        /// Guards the compare-and-update of _oldConversionProgressValue, because the registered
        /// wait may run its callback on different thread-pool threads.
        /// </summary>
        private Object _processValueLock;

        #endregion

        #region Properties
        /// <summary>
        /// Gets/Sets the path of source file. 
        /// </summary>
        public string SourceFilePath
        {
            get {return strSrcFilePath;}
            // Null is stored as an empty string; any other value is resolved to a full path
            // against the process's current directory. The same rule holds for the destination and
            // profile paths.
            set {strSrcFilePath = ((value == null) ? string.Empty : Path.GetFullPath(value));}
        }

        /// <summary>
        /// Gets/Sets the path of converted destination file.
        /// </summary>
        public string DestinationFilePath
        {
            get {return strDesFilePath;}
            set {strDesFilePath = ((value == null) ? string.Empty : Path.GetFullPath(value));}
        }

        /// <summary>
        /// Gets/Sets the path of the profile setting file. 
        /// </summary>
        public string ProfileFilePath
        {
            get { return strProfileFilePath; }
            set { strProfileFilePath  = ((value == null) ? string.Empty : Path.GetFullPath(value)); }
        }

        public string NamedPipePath
        {
            get { return strNamedPipePath; }
            // The pipe name is only trimmed, not resolved as a path; an empty value makes
            // SendMessageToPipe send nothing.
            set { strNamedPipePath = ((value == null) ? string.Empty : value.Trim()); }
        }

        /// <summary>
        /// Gets/Sets user conversion strategy option used for batch conversion
        /// </summary>
        public ConversionStrategy UserConversionStrategy { get; set; }
        /// <summary>
        /// Gets/Sets user profile's value used for batch conversion
        /// </summary>
        public Profiles? UserProfileValue { get; set; }
        /// <summary>
        /// Gets/Sets user need to force encoder to use this video bitrate  for batch conversion
        /// </summary>
        public int UserVideoBitrateKBPS { get; set; }
        /// <summary>
        /// Gets/Sets user need to force encoder to use this Mp4 profile for batch conversion
        /// </summary>
        public MP4Profiles? Mp4Profile { get; set; }

        /// <summary>
        /// Gets/Sets user need to force this H.264 encoder for batch conversion
        /// </summary>
        public H264Encoder? H264Encoder { get; set; }


        /// <summary>
        /// Gets/Sets the profile type.
        /// </summary>
        public int ProfileType { get; set; }

        /// <summary>
        /// Gets/Sets the time to wait for conversion's 
        /// completion.
        /// </summary>
        public int ConversionTimeout { get; set; }

        #endregion

        #region Constructor
        /// <summary>
        /// ProfileType starts at -1, meaning "not set", because Start copies it to the converter
        /// only when it is zero or more. ConversionTimeout comes from application settings and is
        /// later used as the wait period, in milliseconds, for the thread-pool timer.
        /// </summary>
        public CvConversionProcessor():
            base()
        {
            strSrcFilePath  =  String.Empty;
            strDesFilePath = String.Empty;
		    strProfileFilePath = String.Empty;
            strNamedPipePath = String.Empty;
            hdlConverter = null;
            ProfileType = -1;
            UserConversionStrategy = ConversionStrategy.LowestEncodingTime;
            ConversionTimeout  = CaptureAndConvertUtility.Properties.Settings.Default.ConversionTimeout;
            _processValueLock = new Object();
        }

        /// <summary>
        /// Passes false so that finalization still releases the converter and paths through the
        /// shared Dispose path.
        /// </summary>
        ~CvConversionProcessor()
        {
            Dispose(false);
        }
        #endregion

        #region IDisposable Members
        /// <summary>
        /// Dispose the object and reset it to un-init state.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The converter and paths are released only while not yet disposed; base.Dispose is
            // still called on every call, including repeat calls.
            if (!Disposed)
            {
                //Reset states.
                DisposeConverter();

                //Release the current files. 
                strSrcFilePath  =  null;
                strDesFilePath = null;
                strProfileFilePath = null;
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Dispose the converter.
        /// </summary>
        private void DisposeConverter()
        {
            try
            {
                // The handlers are detached before Dispose so the converter holds no further
                // references to this processor's methods.
                if (null != hdlConverter)
                {
                    hdlConverter.ProcedureAborted -= new EventHandler(hdlConverter_ProcedureAborted);
                    hdlConverter.ProcedureFinished -= new EventHandler(hdlConverter_ProcedureFinished);

                    //Reset the controller's status.
                    hdlConverter.Dispose();
                }
            }

            catch (ThreadAbortException e)
            {
                throw e;
            }

            catch (Exception z)
            {
                //Ignore the exceptions.
                CvLogger.RecordMessage(z, null, "{A1E8028C-E332-4c70-B4E8-695DD697A894}");
            }

            finally
            {
                // Cleared in finally even when Dispose threw, so a later Start builds a new
                // converter and the timer callback sees null and returns early.
                hdlConverter = null;
            }
        }

        #endregion

        #region ICvMultithreadProcessor Members

        public override void Start(object parameter)
        {
            try
            {
                // Only logs the current Windows identity; a failure there is logged and does not
                // stop the conversion.
                AnalyzeServiceAuthenticationInfo();

                // Releases any converter left from an earlier run, detaching its handlers, before
                // a new one is created below.
                DisposeConverter();

                //Check if the input file exists.
                if (!File.Exists(strSrcFilePath))
                {
                    // This exception is caught below, logged and then reported through the abort
                    // handler like any other start failure.
                    throw new FileNotFoundException(string.Format("Cannot find the source video file. File: {0}", strSrcFilePath));
                }

                //Empty the target file.
                CvFileController.DeleteFileIfExists(strDesFilePath);

                //Create the target directory, if not exists. 
                CvFileController.CreateDirectoryIfNotExists(Path.Combine(Path.GetTempPath(), @"ElvaRia\Temp\"));

                // A new converter is built for each run and receives the paths and options in the
                // lines that follow.
                hdlConverter = new CvMediaConverter();

                hdlConverter.SourceFilePath = strSrcFilePath;
                hdlConverter.DestinationFilePath = strDesFilePath;

                ConversionGraphSettings conversionSetting = CvProfileManager.GetGraphSettings();

                // The int is cast to ApplicationSource only when non-negative; the default -1
                // leaves the converter's own profile type untouched.
                if (ProfileType >= 0)
                {
                    hdlConverter.ProfileType = (ApplicationSource) ProfileType;
                }

                // With customized profiles enabled, the converter gets the full profile file path;
                // otherwise it gets only that file's folder. For example, D:\Profiles\a.xml
                // becomes D:\Profiles.
                if (!string.IsNullOrEmpty(strProfileFilePath))
                {
                    if (conversionSetting.EnableCustomizedProfile)
                    {
                        hdlConverter.ProfileFilePath = strProfileFilePath;
                    }
                    else
                    {
                        hdlConverter.ProfileFilePath = Path.GetDirectoryName(strProfileFilePath);
                    }
                }

                hdlConverter.UserConversionStrategy = UserConversionStrategy;
                hdlConverter.UserProfileValue = UserProfileValue;
                hdlConverter.UserVideoBitrateKBPS = UserVideoBitrateKBPS;
                hdlConverter.Mp4Profile = Mp4Profile;
                hdlConverter.H264Encoder = H264Encoder;

                //Register the event handler.
                hdlConverter.ProcedureAborted += new EventHandler(hdlConverter_ProcedureAborted);
                hdlConverter.ProcedureFinished += new EventHandler(hdlConverter_ProcedureFinished);

                // Because executeOnlyOnce is false, the callback runs each time SignalHandle is
                // signaled (timeout false) and again whenever ConversionTimeout milliseconds pass
                // without a signal (timeout true). The registration is stored on the converter.
                hdlConverter.RegisteredWaitHandle = ThreadPool.RegisterWaitForSingleObject(
                    hdlConverter.SignalHandle,
                    new WaitOrTimerCallback(hdlConverter_WaitOrTimerCallback),
                    hdlConverter,
                    ConversionTimeout,
                    false);

                // Reset before starting, so that the first non-zero progress reading of this run
                // counts as a change.
                _oldConversionProgressValue = 0;

                hdlConverter.Start(null);

                // Blocks the calling thread until the converter finishes, either normally, by
                // Stop, or after the timeout callback stops it.
                hdlConverter.WaitForFinish();
            }
            catch (ThreadAbortException e)
            {
                // Thread aborts are rethrown instead of being logged or reported as a conversion
                // failure; the same pattern recurs in each catch block below.
                throw e;
            }
            
            catch (Exception z)
            {
                CvLogger.RecordMessage(z, null, "{8AD0F57B-E3DB-47eb-BC68-E1844CEF2943}");
                // Reported as the converter's own abort is: to the callers and over the named pipe.
                hdlConverter_ProcedureAborted(this, new CvEventArgs(null, z));
            }
        }


        /// <summary>
        /// Requests a stop and then blocks until the converter has finished. Abort below only
        /// requests the stop and does not wait.
        /// </summary>
        public override void Stop()
        {
            if (null != hdlConverter)
            {
                hdlConverter.Stop();
                hdlConverter.WaitForFinish();
            }
        }

        public override void Abort()
        {
            if (null != hdlConverter)
            {
                hdlConverter.Stop();
            }
        }

        public override void WaitForFinish()
        {
            if (null != hdlConverter)
            {
                hdlConverter.WaitForFinish();
            }
        }
        #endregion

        #region Private work function

        /// <summary>
        /// Writes the process's current Windows identity details to the log, as a diagnostic before
        /// each conversion.
        /// </summary>
        private void AnalyzeServiceAuthenticationInfo()
        {
            WindowsIdentity identity = null;

            try
            {
                identity = WindowsIdentity.GetCurrent();
                CvLogger.RecordMessage(null, string.Format(
                    "Current identity info:\r\nAuthentication Type: {0}\r\nAnonymous: {1}\r\nAuthenticated: {2}\r\nGuest: {3}\r\nSystem: {4}\r\nName: {5}\r\nToken: {6}",
                    identity.AuthenticationType, identity.IsAnonymous, identity.IsAuthenticated,
                    identity.IsGuest, identity.IsSystem, identity.Name, identity.Token),
                    "{778B530F-6DA2-42fd-85E6-51EECAD6CA56}");
            }
            
           catch (ThreadAbortException e)
            {
                throw e;
            }
            
            catch (Exception exp)
            {
                CvLogger.RecordMessage(exp, null,
                    "{AC6DF2DA-1330-494e-859B-94C429574003}");
            }
        }

        /// <summary>
        /// Raised by the converter on abort and also called directly by Start on failure. It
        /// notifies callers first, so they are still told even if the logging or pipe send below
        /// fails.
        /// </summary>
        private void hdlConverter_ProcedureAborted(object sender, EventArgs e)
        {
            CvEventArgs args = null;

            CvConversionMessage msg = null;

            OnProcedureAborted(e);
            try
            {
                CvLogger.RecordMessage(null, string.Format("Conversion failed on file: {0}",
                              strSrcFilePath), "{A29C5206-1185-472c-AEB1-4993E14178AF}");


                //Parset the error message.
                if ((null == e) || !(e is CvEventArgs))
                {
                    // For a plain EventArgs, callers have already been notified but nothing is
                    // sent over the pipe, because there is no error to carry.
                    return;
                }

                args = (CvEventArgs)e; 
                msg = new CvConversionMessage();
                // Includes the log file location, so the pipe reader can find the full details.
                msg.LogFilePath = CvLogger.Logger.LogFilePath;

                if (null == args.Exception)
                {
                    // When only a message text is present, it is wrapped in a new Exception, so
                    // the message's Tag holds an Exception in both branches.
                    msg.Tag = new Exception(args.Message);
                }
                else if (null != args.Exception)
                {
                    msg.Tag = args.Exception;
                }

                //Send out the error messages over named pipe.
                if ((null != msg) && (null != msg.Tag))
                {
                    SendMessageToPipe(msg);
                }
            }
            
            catch (ThreadAbortException exp)
            {
                throw exp;
            }
            
            catch (Exception z)
            {
                CvLogger.RecordMessage(z, null,
                    "{056B3E1A-16C9-4728-8772-4D37C57C69C9}");
            }
        }

        /// <summary>
        /// Only logs the destination path; it sends nothing over the pipe.
        /// </summary>
        private void hdlConverter_ProcedureFinished(object sender, EventArgs e)
        {
            CvLogger.RecordMessage(null, string.Format("Conversion finished. File: {0}", 
                                                       strDesFilePath), "{A365B013-C562-40b5-B85A-800F1F303A8C}");
        }

        /// <summary>
        /// The state argument is the converter, but the method reads the hdlConverter field
        /// instead. timeout is true when ConversionTimeout elapsed without a signal.
        /// </summary>
        private void hdlConverter_WaitOrTimerCallback(object state, bool timeout)
        {
            CvConversionMessage msg = null;

            try
            {
                // The registered wait can still fire after DisposeConverter has cleared the field;
                // in that case there is nothing to report.
                if (null == hdlConverter)
                {
                    return;
                }

                if (timeout)
                {
                    CvConversionTimeoutException exp = null;

                    //Handle the timeout.
                    try
                    {
                        // The converter is stopped and its handles are closed, which ends the
                        // blocked WaitForFinish in Start. If either call throws, msg stays null
                        // and no timeout message is sent.
                        hdlConverter.Stop();
                        hdlConverter.CloseHandles();

                        //Prepare the message to UI caller.
                        exp = new CvConversionTimeoutException();

                        msg = new CvConversionMessage();
                        msg.Tag = exp;
                    }

                    catch (ThreadAbortException e)
                    {
                        throw e;
                    }

                    catch (Exception z)
                    {
                        CvLogger.RecordMessage(z, null,
                            "{91AB168E-C17C-4509-9CD7-0C117BBC870C}");
                    }

                }
                else //Else for timeout.
                {
                    bool changed = false;

                    try
                    {
                        // Progress is read outside the lock; the lock covers only the
                        // compare-and-update. For readings 0, 0, 12.5, 12.5 and 30, messages go
                        // out only for 12.5 and 30.
                        double currentProgressValue = hdlConverter.Progress;

                        // Try lock object for processValue
                        //
                        lock (_processValueLock)
                        {
                            //the event triggers twice:one is before pre-conversion, 
                            //another is after pre-conversion. And the progress values are all zero. 
                            //So only changed progress values should send back messages. 
                            if (currentProgressValue != _oldConversionProgressValue)
                            {
                                _oldConversionProgressValue = currentProgressValue;
                                changed = true;
                            }
                        }
                        //>>endlock

                        //Prepare the message to UI caller.
                        if (changed)
                        {
                            msg = new CvConversionMessage();

                            // Progress is read again here, so the value sent can differ from the
                            // value just compared if the converter moved on in between.
                            msg.Progress = hdlConverter.Progress;
                            // The stage is taken from IsPreProcessCompleted: PostProcessing once
                            // pre-processing is done, and PreProcessing before that.
                            if (hdlConverter.IsPreProcessCompleted)
                            {
                                msg.Status = ConversionStaus.PostProcessing;
                            }
                            else
                            {
                                msg.Status = ConversionStaus.PreProcessing;
                            }
                        }
                    }
                    catch (ThreadAbortException e)
                    {
                        throw e;
                    }

                    catch (Exception z)
                    {
                        CvLogger.RecordMessage(z, null,
                            "{001351F2-670C-44d6-BBCB-02BACA611704}");
                    }
                    
                } //>>timeout or not.

                //Send out the error messages over named pipe.
                if (null != msg)
                {
                    // Reached with a timeout exception message, with a changed-progress message,
                    // or with null when neither applied; null sends nothing.
                    SendMessageToPipe(msg);
                }

            }
            catch (ThreadAbortException e)
            {
                throw e;
            }

            catch (Exception z)
            {
                CvLogger.RecordMessage(z, null, "{0592743F-1038-4606-91D9-20FA3E38671F}");
            }
        }

        #endregion

        #region Support methods

        /// <summary>
        /// Each message opens its own pipe client, writes once and disposes it. Failures are logged
        /// and not rethrown, so reporting never interrupts the conversion.
        /// </summary>
        private void SendMessageToPipe(CvConversionMessage msg)
        {
            MemoryStream stream = null;

            NamedPipeClient client = null;

            try
            {
                if (0 < strNamedPipePath.Length)
                {
                    //Serialize the message.
                    stream = SerializeDataToStream(msg);

                    if (null != stream)
                    {
                        //Send the binary stream to named pipe.
                        client = new NamedPipeClient(strNamedPipePath);

                        // Serialize leaves the MemoryStream positioned at its end, and these
                        // arguments ask for the stream to be written from its beginning.
                        client.BeginWrite(stream, 0, SeekOrigin.Begin);

                        // Completes the write started above before the client is disposed in
                        // finally.
                        client.EndWrite();
                    }
                }
            }
            catch (ThreadAbortException e)
            {
                throw e;
            }

            catch (Exception z)
            {
                CvLogger.RecordMessage(z, null,
                    "{20DBB638-570B-4f4c-BD04-E4AD7787D63D}");
            }

            finally
            {
                //Release the resources.
                if (null != client)
                {
                    // The client and stream are released in finally whether the send succeeded or
                    // failed.
                    client.Dispose();
                }

                if (null != stream)
                {
                    stream.Close();
                }
            }
        }

        /// <summary>
        /// Serialize the content as a memory stream.
        /// </summary>
        private MemoryStream SerializeDataToStream(Object obj)
        {
            // On success the stream is returned open and the caller owns it (SendMessageToPipe
            // closes it). On failure, finally closes it here.
            bool success = false;
            MemoryStream stream = null;

            try
            {
                BinaryFormatter binaryIOArchiver = new BinaryFormatter();

                //The output stream.
                stream = new MemoryStream();

                //Write.
                binaryIOArchiver.Serialize(stream, obj);

                success = true;
                return stream;
            }
            
            catch (ThreadAbortException e)
            {
                throw e;
            }
            
            catch (Exception z)
            {
                CvLogger.RecordMessage(z, null,
                    "{39B94E26-9769-4e70-AA66-99FAEC25DAF1}");
                // A null return tells SendMessageToPipe to skip sending; the serialization error
                // has already been logged.
                return (null);
            }

            finally
            {
                if (!success)
                {
                    if (null != stream)
                    {
                        stream.Close();
                    }
                }
            }

        }

        #endregion
    }
}
