using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using System.Diagnostics;
using System.Threading;
using System.IO;

using ElvaRiaPackageUtil;

using ElvaRia.Upload.Components.IPC;
using ElvaRia.Upload.Components.Controller;

using ElvaRia.Components.ProfileManager;
using CaptureAndConvert;

namespace ElvaRia.Upload.Components.Conversion
{
    public class CvMediaConvertAlternative : CvHomeConverter
    {
        /// <summary>
        /// Timeout for waiting the last pipe message
        /// </summary>
        private const int WAIT_PIPE_MESSAGE_PROCESSING_TIMEOUT = 10000; //10 sec
        /// <summary>
        /// Parameter name - Source File
        /// </summary>
        private const string PARA_SRC_FILE_NAME = "{4ED1A3A8-91D7-4d70-A2BB-0204C6A97177}";
        /// <summary>
        /// Parameter name - Destination File
        /// </summary>
        private const string PARA_DES_FILE_NAME = "{AE68671B-7941-4411-88E4-4E738619DB9C}";
        /// <summary>
        /// Parameter name - profile value
        /// </summary>
        private const string PARA_NATIVE_PROFILE = "{F83C4CB5-EA46-40fe-9E2F-1DB2C331D7EF}";
        /// <summary>
        /// Parameter name - NamedPipePath for native application
        /// </summary>
        private const string PARA_NAMED_PIPE_PATH_NATIVE = "{67E3FC63-638A-4a2d-A1EC-904F4C780435}";

        /// <summary>
        /// Inidicates if the convertion is in the preprocess
        /// </summary>
        private bool blIsPreProcessCompleted;
        /// <summary>
        /// Conversion progress
        /// </summary>
        private double dblProgress;
        /// <summary>
        /// Named pipe path
        /// </summary>
        private string strNamedPipePath;
        /// <summary>
        /// Native Process
        /// </summary>
        private Process hdlProc;

        /// <summary>
        /// Handle to mute the processing pipe message
        /// </summary>
        private AutoResetEvent hdlMutePipeMsgProc;
        /// <summary>
        /// Named Pipe Server
        /// </summary>
        private NamedPipeServer hdlNamedPipeServer;

        /// <summary>
        /// Indicates whether the file conversion process exit event has been handled.
        /// </summary>
        private volatile bool _cacProcessExitEventHandled;

        /// <summary>
        /// Indicates if the procedure is in the pre-process stage
        /// </summary>
        public override bool IsPreProcessCompleted
        {
            get
            {
                return this.blIsPreProcessCompleted;
            }
        }
        /// <summary>
        /// Conversion progress
        /// </summary>
        public override double Progress
        {
            get
            {
                return this.dblProgress;
            }
        }
        /// <summary>
        /// The path of the log file for the converter
        /// </summary>
        public string LogFilePath { get; set; }
        /// <summary>
        /// In kbpit per second
        /// </summary>
        public int? UserVideoBitrateKbps { get; set; }
        /// <summary>
        /// Profile Type
        /// </summary>
        public ApplicationSource? ProfileType { get; set; }
        /// <summary>
        /// Video destination format
        /// </summary>
        public ElvaRia.Components.MediaEditor.VideoConversion.ConversionStrategy DestinationFormat { get; set; }
        /// <summary>
        /// Video profile value
        /// </summary>
        public Profiles? ProfileValue { get; set; }

        /// <summary>
        /// MP4 Profile
        /// </summary>
        public MP4Profiles? Mp4Profile { get; set; }

        /// <summary>
        /// H.264 Encoder
        /// </summary>
        public H264Encoder? H264Encoder { get; set; }

        /// <summary>
        /// The directory path which contains the .dll files of the current procedure
        /// </summary>
        public string ExecutableDirPath { get; set; }

        /// <summary>
        ///  Gets the native media conversion process priority for this application.
        /// </summary>
        public static ProcessPriorityClass MediaConversionProcessPriority
        {
            get
            {
                var processPriority = ProcessPriorityClass.Idle;

                switch (Properties.Settings.Default.ConversionProcessPriority.ToLower())
                {
                    case "low":
                        processPriority = ProcessPriorityClass.Idle;
                        break;

                    case "normal":
                        processPriority = ProcessPriorityClass.Normal;
                        break;

                    case "high":
                        processPriority = ProcessPriorityClass.High;
                        break;
                }

                return processPriority;
            }
        }
        /// <summary>
        /// Constructor
        /// </summary>
        public CvMediaConvertAlternative()
            : base()
        {
            try
            {
                //
                //Initialize Internal Variables
                //
                this.blIsPreProcessCompleted = true;
                this.dblProgress = -1;
                this.strNamedPipePath = string.Empty;
                this.hdlProc = null;
                this.hdlMutePipeMsgProc = new AutoResetEvent(false);

                //
                //Initialize Public Variables
                //
                this.ExecutableDirPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                //
                //Record Exception
                //
                CvLogger.RecordMessage(ex, null, "{AF86E143-3C27-4676-A035-84C89163098C}");
                throw ex;
            }
        }
        /// <summary>
        /// Dispose
        /// 
        /// Security Issue:
        /// The current implementation will kill the associated process while exiting, and therefore cannot resume the conversion while exit and restart in some frameworks
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            //
            //Double check
            //In case another process dispose the object during the thread acquires the lock
            //
            if (!blDisposed)
            {
                //
                //END
                //
                try
                {
                    if (this.hdlNamedPipeServer != null)
                    {
                        this.hdlNamedPipeServer.Dispose();
                    }
                    this.hdlNamedPipeServer = null;
                }
                catch
                {
                }

                try
                {
                    //
                    //Terminate the procedure
                    //
                    DisposeProcess();
                }
                catch
                { }

                try
                {
                    if (this.hdlMutePipeMsgProc != null)
                    {
                        this.hdlMutePipeMsgProc.Close();
                    }
                    this.hdlMutePipeMsgProc = null;
                }
                catch
                { }
            }
            //
            //Invoke the base class
            //
            base.Dispose(disposing);
        }
        /// <summary>
        /// Dispose the procedure
        /// </summary>
        public override void Dispose()
        {
            //
            //GC do not call Finalize of this object
            //
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Dispose the process
        /// </summary>
        protected void DisposeProcess()
        {
            Stop();

            if (this.hdlProc != null)
            {
                try
                {
                    if (!this.hdlProc.HasExited)
                    {
                        this.hdlProc.Kill();
                    }
                }
                catch
                { }

                try
                {
                    this.hdlProc.Dispose();
                }
                catch
                { }

                this.hdlProc = null;
            }
        }
        /// <summary>
        /// Start the Procedure
        /// </summary>
        /// <param name="parameter">No effect</param>
        public override void Start(object parameter)
        {
            CvEventArgs cea = null;

            try
            {
                // Delete file beforing converstion
                CvFileController.DeleteFileIfExists(this.DestinationFilePath);

                //
                //Dispose process
                //
                DisposeProcess();
                this._cacProcessExitEventHandled = false;

                //
                //Create new process
                //
                this.hdlProc = this.GetConversionProcess();
                if (this.hdlProc != null)
                {
                    //
                    //Listen to Process Messages
                    //
                    ListenToProcessMessage();

                    //
                    //Start the conversion procedure
                    //
                    this.hdlProc.Start();
                    try
                    {
                        this.hdlProc.PriorityBoostEnabled = true;
                        this.hdlProc.PriorityClass = MediaConversionProcessPriority;
                    }
                    catch (Exception ex_prio)
                    {
                        CvLogger.RecordMessage(ex_prio, "Warning: the process's thread priority cannot be set.", "{FE1C2286-F5B3-4109-A1F8-C1C65EDA5ABB}");
                    }
                }
                else
                {
                    //
                    //Write log
                    //
                    CvLogger.RecordMessage(null, string.Format("Cannot get process for conversion. File: {0}", this.SourceFilePath), "{2952E636-DEB2-4372-A91B-319F8E58FC8B}");
                    //
                    //There we assume no event would be invoked in this[Avoid exception in thread issue]
                    //
                    cea = new CvEventArgs();
                    cea.Exception = new Exception("Cannot get process for conversion.");
                    this.OnProcedureAborted(cea);
                }
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{97C5E667-C272-4a71-8F9E-B916ADE325EB}");

                cea = new CvEventArgs();
                cea.Exception = ex;

                this.OnProcedureAborted(cea);
            }
        }
        /// <summary>
        /// Stop the procedure
        /// </summary>
        public override void Stop()
        {
            try
            {
                if (this.hdlProc != null && !this.hdlProc.HasExited)
                {
                    this.blStopping = true;

                    try
                    {
                        //
                        //Stop the process
                        //
                        this.hdlProc.Kill();
                    }
                    catch { }


                    this.OnProcedureAborted(new CvEventArgs(null, new OperationCanceledException()));
                }
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{3AD2A89A-40DB-44d8-8E2C-E6F72F4FCE19}");
            }
        }
        /// <summary>
        /// Speed up to stop
        /// </summary>
        public override void Abort()
        {
            //
            //Because Conversion Procedure does NOT support resume
            //Stop() is ok for conversion
            //
            Stop();
        }
        /// <summary>
        /// Wait untill the procedure to finish
        /// </summary>
        public override void WaitForFinish()
        {
            try
            {
                if (this.hdlProc != null)
                {
                    while (!this.hdlProc.HasExited)
                    {
                        //
                        //Wait a short period for the process exit event to complete.
                        //
                        this.hdlProc.WaitForExit(2000);

                        if (this.blStopping)
                        {
                            break;
                        }               
                    }


                    while (!this._cacProcessExitEventHandled)
                    {
                        //
                        //Wait a short period for the process exit event to complete.
                        //
                        this.hdlProc.WaitForExit(2000);

                        if (this.blStopping)
                        {
                            break;
                        }
                    }
                }
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{AB0B9DAE-8205-4270-BD3A-5269EB302FBE}");
            }
        }
        /// <summary>
        /// Construct the process
        /// </summary>
        /// <returns></returns>
        private Process GetConversionProcess()
        {
            //
            //Check if the executable exists and get the arguments for the process
            //
            var psi = this.GetProcessStartInfo(); ;
            var proc = new Process();

            //
            //Set start up info
            //
            proc.StartInfo = psi;
            proc.EnableRaisingEvents = true;
            proc.OutputDataReceived += new DataReceivedEventHandler(hdlProcess_OutputDataReceived);
            proc.Exited += new EventHandler(hdlProcess_Exited);

            return proc;
        }
        /// <summary>
        /// Get ProcessStartInfo in a String
        /// </summary>
        /// <returns></returns>
        private string GetProcessStartInfoCommandLine()
        {
            //
            //Line Format:  "c:\***\CaptureAndConvertUtility.exe" {Params}
            //
            string strCmdLine = null;

            string strPath = this.GetExecutablePath();
            if (!File.Exists(strPath))
            {
                throw new FileNotFoundException("Cannot find the program for conversion.", strPath);
            }
            string strCmdLineParams = GetParameterList();

            strCmdLine = string.Format("{0} {1}", strPath, strCmdLineParams);

            return strCmdLine;
        }
        /// <summary>
        /// Get the ProcessStartInfo object
        /// </summary>
        /// <returns></returns>
        private ProcessStartInfo GetProcessStartInfo()
        {
            var execPath = this.GetExecutablePath();
            if (!File.Exists(execPath))
            {
                throw new FileNotFoundException("Cannot find the program for conversion.", execPath);
            }

            var arguments = GetParameterList();

            return CvSubProcessController.GetStandardStartInfo(execPath, arguments);
        }
        /// <summary>
        /// Get Parameter List
        /// Refer to Capture And Convert Conversion Portal
        /// </summary>
        /// <returns></returns>
        private string GetParameterList()
        {
            string strParams = string.Empty;

            //
            //Command Type - Video conversion
            //
            strParams = string.Format("{0} {1} {2}", strParams, "-cmd", "video");
            //
            //Source File
            //
            strParams = string.Format("{0} {1} {2}", strParams, "-src", this.AddQuoteToParameter(this.SourceFilePath));
            //
            //Profile
            //
            if (!string.IsNullOrEmpty(this.ConversionProfile))
            {
                strParams = string.Format("{0} {1} {2}", strParams, "-profile", this.AddQuoteToParameter(this.ConversionProfile));
            }
            //
            //Profile Type
            //
            if (this.ProfileType != null)
            {
                strParams = string.Format("{0} {1} {2}", strParams, "-profiletype", ((int)this.ProfileType));
            }
            //
            //Destination File
            //
            strParams = string.Format("{0} {1} {2}", strParams, "-des", this.AddQuoteToParameter(this.DestinationFilePath));
            //
            //Named Pippe Path
            //
            this.strNamedPipePath = NamedPipeServer.GetLocalPipePath(null);
            strParams = string.Format("{0} {1} {2}", strParams, "-pipe", this.AddQuoteToParameter(this.strNamedPipePath));
            //
            //Conversion Strategy
            //
            strParams = string.Format("{0} {1} {2}", strParams, "-conversionstrategy", (int)this.DestinationFormat);
            //
            //The profile value of the video, probably size.
            //
            if (this.ProfileValue != null)
            {
                strParams = string.Format("{0} {1} {2}", strParams, "-profilevalue", (int)this.ProfileValue);
            }
            //
            //Video Bitrate - User Customazation
            //
            if (this.UserVideoBitrateKbps != null)
            {
                if (this.UserVideoBitrateKbps.Value > 0)
                {
                    strParams = string.Format("{0} {1} {2}", strParams, "-kbps", this.UserVideoBitrateKbps.Value);
                }
            }
            //
            //MP4 Profile
            //
            if (this.Mp4Profile != null)
            {
                if (this.ProfileValue != null)
                {
                    if (this.ProfileValue.Value == ElvaRia.Components.ProfileManager.Profiles.Mp4Video540p_30)
                    {
                        strParams = string.Format("{0} {1} {2}", strParams, "-mp4profile", (int)this.Mp4Profile);
                    }
                }
            }
            //
            //H.264 Encoder
            //
            if (this.H264Encoder != null)
            {
                strParams = string.Format("{0} {1} {2}", strParams, "-h264encoder", (int)this.H264Encoder);
            }
            //
            //Return
            //
            return strParams;
        }

        private string GetExecutablePath()
        {
            return Path.Combine(this.ExecutableDirPath, "CaptureAndConvertUtility.exe");
        }
        /// <summary>
        /// Add " " to the parameter
        /// </summary>
        /// <param name="para"></param>
        /// <returns></returns>
        private string AddQuoteToParameter(string para)
        {
            if (para != null)
            {
                para = string.Format("\"{0}\"", para);
            }

            return para;
        }
        /// <summary>
        /// Listen to messages sent from the conversion process
        /// </summary>
        private void ListenToProcessMessage()
        {
            try
            {
                //
                //Create Named Pipeline
                //
                if (!string.IsNullOrEmpty(this.strNamedPipePath))
                {
                    //
                    //Server
                    //
                    this.hdlNamedPipeServer = new NamedPipeServer(this.strNamedPipePath);
                    this.hdlNamedPipeServer.DataReceived += hdlNamedPipeServer_DataReceived;

                    //
                    //Start Listening
                    //
                    this.hdlNamedPipeServer.StartListening();
                }

            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{9628F2F6-7FDE-44a4-97E2-A24E8BEA9CBD}");
            }
        }
        /// <summary>
        /// Parse the converison message
        /// </summary>
        /// <param name="srcStream"></param>
        /// <returns></returns>
        private CvConversionMessage ParseToConversionMessage(Stream srcStream)
        {
            object oject = null;
            CvConversionMessage cvConvMsg = null;

            try
            {
                //
                //Seek
                //
                srcStream.Seek(0, SeekOrigin.Begin);
                //
                //Binary Formatter
                //
                var formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
                oject = formatter.Deserialize(srcStream);

                if (oject is CvConversionMessage)
                {
                    cvConvMsg = (CvConversionMessage)oject;
                }

                return cvConvMsg;
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Event received from the process
        /// Used as debug
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void hdlProcess_OutputDataReceived(object sender, DataReceivedEventArgs e)
        {
            try
            {
                if (!this.hdlProc.HasExited)
                {
                    System.Console.WriteLine("Sender: {0}; Data Received: {1}", sender.ToString(), e.Data);
                }
                else
                {
                    System.Console.WriteLine("Process has exited.");
                }
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{90C67772-74FE-4515-A140-B25909098953}");
            }
        }
        /// <summary>
        /// Data Received from the NamedPipeServer
        /// </summary>
        private void hdlNamedPipeServer_DataReceived(object sender, EventArgs e)
        {
            NamedPipeOperationEventArgs hdlArgs = null;
            CvConversionMessage cvMessage = null;

            try
            {
                //
                //Convert to NamedPipeOperationEventArgs
                //
                if (e != null)
                {
                    if (e is NamedPipeOperationEventArgs)
                    {
                        hdlArgs = (NamedPipeOperationEventArgs)e;
                        cvMessage = this.ParseToConversionMessage(hdlArgs.OperationEventArgs.DataStream);
                    }
                }
                //
                //Receive message from current process
                //
                if (cvMessage != null)
                {
                    if (cvMessage.ProcessID == this.hdlProc.Id)
                    {
                        //
                        //Log File Path
                        //
                        if (!string.IsNullOrEmpty(cvMessage.LogFilePath))
                        {
                            this.LogFilePath = cvMessage.LogFilePath;
                        }
                        //
                        //Normal Status
                        //
                        if (cvMessage.Tag == null)
                        {
                            //
                            //Deal with the Status
                            //
                            if (cvMessage.Status == ConversionStaus.Analyzing)
                            {
                                this.blIsPreProcessCompleted = false;
                            }
                            else
                            {
                                this.blIsPreProcessCompleted = true;
                            }
                            //
                            //Progress
                            //
                            this.dblProgress = cvMessage.Progress;
                            //
                            //Update
                            //
                            this.hdlSignal.Set();
                        }
                        else
                        {
                            if (cvMessage.Tag is CvDvrError)
                            {
                                this.OnProcedureAborted(new CvEventArgs(null, (CvDvrError)cvMessage.Tag));
                            }
                        }
                    }
                }
                //
                //Set the signal
                //
                this.hdlMutePipeMsgProc.Set();
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{DBDDF577-B3F5-483f-968B-EA3AABD9E33C}");
            }
        }
        /// <summary>
        /// Event raised when the associated process exited
        /// </summary>
        private void hdlProcess_Exited(object sender, EventArgs e)
        {
            bool blSuccess = false;
            FileInfo hdlFi = null;
            CvEventArgs cve = null;

            try
            {
                //
                //Make sure the process object exits
                //
                if (this.hdlProc != null && this.hdlProc.HasExited)
                {
                    //
                    //Wait for the last pipe message to report finish
                    //
                    this.hdlMutePipeMsgProc.WaitOne(WAIT_PIPE_MESSAGE_PROCESSING_TIMEOUT, false);
                    //
                    //Valid exit code
                    //
                    if (this.hdlProc != null && this.hdlProc.ExitCode == 0)
                    {
                        //
                        //Get the converted file info
                        //
                        try
                        {
                            hdlFi = new FileInfo(this.DestinationFilePath);
                            if (hdlFi.Exists)
                            {
                                if (hdlFi.Length > 0)
                                {
                                    blSuccess = true;
                                }
                                else
                                {
                                    //
                                    //Exception - Destination File Length 0
                                    //
                                    CvLogger.RecordMessage(null, string.Format("Destination file size is 0. Destination: {0}; Source: {1}", this.DestinationFilePath, this.SourceFilePath), "{65D53D13-A9D1-4e67-8380-545CF361FF16}");
                                    //
                                    //Notify
                                    //
                                    cve = new CvEventArgs();
                                    cve.Exception = new CvDvrError(string.Format("Destination file size is 0. Destination: {0}; Source: {1}", this.DestinationFilePath, this.SourceFilePath));
                                }
                            }
                            else
                            {
                                //
                                //Excpetion - Destination File does NOT Exist
                                //
                                CvLogger.RecordMessage(null, string.Format("Cannot find the converted file. Destination: {0}; Source: {1}", this.DestinationFilePath, this.SourceFilePath), "{88D7FD3E-9BFD-4e8c-86DD-B496B9414A9A}");
                                //
                                //Notify
                                //
                                cve = new CvEventArgs();
                                cve.Exception = new CvDvrError(string.Format("Cannot convert file. Source: {0}", this.SourceFilePath));
                            }
                        }
                        catch (ThreadAbortException thread_abort_ex)
                        {
                            throw thread_abort_ex;
                        }
                        catch (Exception ex)
                        {
                            CvLogger.RecordMessage(ex, string.Format("Error occurred while verifying the converted file. Destination: {0}; Source: {1}", this.DestinationFilePath, this.SourceFilePath), "{5749943E-A76D-42b9-A6D2-47270A4E1C5F}");
                            //
                            //Notify
                            //
                            cve=new CvEventArgs();
                            cve.Exception = ex;
                        }
                    }
                    else if (this.blStopping)
                    {
                        cve = new CvEventArgs();
                        cve.Exception = new OperationCanceledException();
                    }
                }
            }
            catch (ThreadAbortException thread_abort_ex)
            {
                throw thread_abort_ex;
            }
            catch (Exception ex)
            {
                CvLogger.RecordMessage(ex, null, "{1686E230-F9CE-49ed-AE6C-ADB7F7A3F355}");
            }
            finally
            {
                this._cacProcessExitEventHandled = true;

                //
                //Raise event
                //
                if (blSuccess)
                {
                    this.OnProcedureFinished(EventArgs.Empty);
                }
                else if (cve == null)
                {
                    this.OnProcedureAborted(EventArgs.Empty);
                }
                else
                {
                    this.OnProcedureAborted(cve);
                }
            }
        }
    }
}
