/*
 * Runs the upload in a separate executable and relays its reports as this object's events. Start
 * opens a named pipe server, then launches the executable with the source file, checksum, pipe
 * path, data location and an optional account on its command line. The child sends
 * binary-serialized CvUploadMessage objects over the pipe. Messages carrying the child's process
 * id update Progress and raise MessageReceived or ProcedureAborted. When the child exits, the exit
 * handler waits briefly for the pipe handler to signal, then raises ProcedureFinished for exit
 * code 0 and ProcedureAborted otherwise. Dispose releases the pipe server, the event and the
 * process.
 */
using System;
using System.Diagnostics;
using System.Xml.Serialization;
using System.IO;
using ElvaRiaPackageUtil.Log;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Components.IPC;
using System.Threading;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;

namespace ElvaRia.Upload.Components.Net
{
    public class CvAlternativeHomeUploader : CvHomeUploader
    {
        /// <summary>
        /// Upper bound, 10 seconds, that the exit handler waits for the pipe handler to signal.
        /// </summary>
        private const int WAIT_PIPE_MESSAGE_PROCESSING_TIMEOUT = 10000;
        /// <summary>
        /// Looked up in ExecutableDirPath; if it is absent, no start info is built and Start
        /// reports an abort.
        /// </summary>
        private const string PROCESS_EXE_FILE_NAME = "CaptureAndConvertUtility.exe";

        private bool disposed;
        /// <summary>
        /// Cleared by Start and set by Dispose; a non-zero exit while it is set is reported as
        /// cancellation.
        /// </summary>
        private bool blStopping;
        private string strNamedPipePath;
        /// <summary>
        /// Set after each pipe message is handled and awaited by the exit handler, so a last
        /// message sent just before exit can be handled before finish or abort is raised.
        /// </summary>
        private AutoResetEvent hdlMutePipeMsgProc;
        private Process hdlProc;
        private ElvaRia.Upload.Components.IPC.NamedPipeServer hdlNamedPipeServer;


        public double Progress { get; set; }
        public Controller.Database.DataLocations DataLocation { get; set; }
        public string Checksum { get; set; }
        public string ExecutableDirPath { get; set; }
        public string HomeAccountName { get; set; }
        public string HomeAccountPassword { get; set; }

        public CvAlternativeHomeUploader() 
        {
            disposed = false;
            blStopping = false;
            hdlMutePipeMsgProc = new AutoResetEvent(false);
            hdlProc = null;
            // The child executable is expected in this assembly's directory, which also becomes
            // the child's working directory.
            ExecutableDirPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        }

        /// <summary>
        /// blStopping is set before the process is killed so that the resulting exit is classed as
        /// cancellation; the pipe server is disposed first.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    blStopping = true;
                    DisposeNamedPipeServer();
                    if (hdlMutePipeMsgProc != null)
                    {
                        hdlMutePipeMsgProc.Close();
                    }
                    DisposeProcess();
                }
            }
            base.Dispose(disposing);
        }
        
        /// <summary>
        /// Kills the child if it is still running, waits for it, releases the handle and clears
        /// hdlProc in the finally block so later Stop or WaitForFinish calls find no process.
        /// </summary>
        private void DisposeProcess() 
        {
            try
            {
                if (hdlProc == null)
                {
                    return;
                }
                if (!hdlProc.HasExited)
                {
                    hdlProc.Kill();
                }
                if (hdlProc != null)
                {
                    if (!hdlProc.HasExited)
                    {
                        hdlProc.Kill();
                        hdlProc.WaitForExit();
                    }
                    hdlProc.Close();
                    hdlProc.Dispose();
                }
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{8F141031-CF61-49d7-9C20-00859DDC0366}");
            }
            finally
            {
                hdlProc = null;
            }
        }

        private void DisposeNamedPipeServer()
        {
            try
            {
                if (hdlNamedPipeServer != null)
                {
                    hdlNamedPipeServer.Dispose();
                }
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{DDF00843-8F51-483c-B152-BC8006482829}");
            }
        }

        public override void Start(object parameter)
        {
            try
            {
                blStopping = false;
                // The pipe is created and listened on before the child starts, because the child
                // receives its path as an argument and reports through it.
                strNamedPipePath = NamedPipeServer.GetLocalPipePath(null);
                ListenToProcessMessage();
                hdlProc = new Process();
                // If GetProcessStartInfo returned null, the assignment or Start throws and the
                // catch reports an abort instead of a start.
                hdlProc.StartInfo = GetProcessStartInfo();
                // The Exited handler, which decides between finished and aborted, is only raised
                // with this flag set.
                hdlProc.EnableRaisingEvents = true;
                hdlProc.OutputDataReceived += new DataReceivedEventHandler(hdlProcess_OutputDataReceived);
                hdlProc.Exited += new EventHandler(hdlProcess_Exited);
                hdlProc.Start();
                OnProcedureStarted(EventArgs.Empty);
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{93985293-EA61-4f53-B2E1-296E4FB74D8A}");
                OnProcedureAborted(new CvEventArgs(null, ex));
            }
        }

        /// <summary>
        /// Kills a running child, waits for it, then raises an abort carrying
        /// OperationCanceledException; does nothing if the child was never started or has already
        /// exited.
        /// </summary>
        public override void Stop()
        {
            try
            {
                if (hdlProc != null && !hdlProc.HasExited)
                {
                    hdlProc.Kill();
                    hdlProc.WaitForExit();
                    OnProcedureAborted(new CvEventArgs(null, new OperationCanceledException()));
                }
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{7162F193-2D3C-4bbd-A961-ED54336F0A1B}");
            }
        }

        public override void Abort()
        {
            this.Stop();
        }

        /// <summary>
        /// Blocks the caller until the child exits; returns at once if none is running.
        /// </summary>
        public override void WaitForFinish()
        {
            try
            {
                if (hdlProc != null && !hdlProc.HasExited)
                {
                    hdlProc.WaitForExit();
                }
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{5D60D031-A16F-4923-8C0D-505E0ECCD0F1}");
            }
        }

        private void ListenToProcessMessage()
        {
            try
            {
                // With an empty path no pipe server exists, so no progress or messages arrive,
                // although Start still launches the child.
                if (strNamedPipePath.Length > 0)
                {
                    hdlNamedPipeServer = new NamedPipeServer(strNamedPipePath);
                    hdlNamedPipeServer.DataReceived += new EventHandler(hdlNamedPipeServer_DataReceived);
                    hdlNamedPipeServer.StartListening();
                }
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{691C5C31-D695-4407-BF93-10BC9E2DCB96}");
            }
        }

        /// <summary>
        /// Builds the child's command line, e.g. -cmd upload -src "D:\in\a b.cvdb" -checksum "x1"
        /// -pipe with the quoted pipe path, then -datalocation 1, where DataLocation is passed as
        /// its integer value. -usr and -pw are added only when both the account name and the
        /// password are non-empty. Returns null when the executable is missing or building fails.
        /// </summary>
        private ProcessStartInfo GetProcessStartInfo()
        {
            ProcessStartInfo hdlProcessStartInfo = null;
            try
            {
                string executablePath = Path.Combine(ExecutableDirPath, PROCESS_EXE_FILE_NAME);
                if (File.Exists(executablePath))
                {
                    string strArguments =
                       String.Format(@"-cmd upload -src {0} -checksum {1} -pipe {2} -datalocation {3}",
                       GetQuotedParameter(this.SourceFilePath),
                       GetQuotedParameter(this.Checksum),
                       GetQuotedParameter(this.strNamedPipePath),
                       (int)DataLocation);
                    if (!string.IsNullOrEmpty(HomeAccountName) && !string.IsNullOrEmpty(HomeAccountPassword))
                    {
                        strArguments = string.Format("{0} -usr {1} -pw {2}", strArguments, GetQuotedParameter(HomeAccountName), GetQuotedParameter(HomeAccountPassword));
                    }
                    hdlProcessStartInfo = Controller.CvSubProcessController.GetStandardStartInfo(executablePath, strArguments);
                    hdlProcessStartInfo.WorkingDirectory = ExecutableDirPath;
                }
                else
                {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot find program to execute command. File: {0}", executablePath), @"{AD917C3F-9EF4-46e9-A9A6-03114B544B1F}");
                }
                return hdlProcessStartInfo;
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{E3EE77BF-50DE-4ccb-94F8-DD4AA92AA671}");
                return null;
            }
        }

        /// <summary>
        /// Double quotes keep a path with spaces as one argument; null or empty input gives an
        /// empty string, which leaves the preceding switch without a value.
        /// </summary>
        private string GetQuotedParameter(string para)
        {
            string strQuotedPara = string.Empty;
            try
            {
                if (para != null && para.Length > 0)
                {
                    strQuotedPara = String.Format("\"{0}\"", para);
                }
                return strQuotedPara;
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{71FAFD21-DCB1-4c26-A493-DB629395A2E6}");
                return String.Empty;
            }
        }

        /// <summary>
        /// Only a CvUploadMessage whose ProcessID matches the current child is acted on. A
        /// CvUploadException in Tag raises an abort, CvEventArgs are forwarded as a message, and
        /// any other tag raises a message with empty arguments.
        /// </summary>
        void hdlNamedPipeServer_DataReceived(object sender, EventArgs e)
        {
            try
            {
                if (e != null)
                {
                    if ((e is ElvaRia.Upload.Components.IPC.NamedPipeOperationEventArgs))
                    {
                        ElvaRia.Upload.Components.IPC.NamedPipeOperationEventArgs npoe = (ElvaRia.Upload.Components.IPC.NamedPipeOperationEventArgs)e;
                        CvUploadMessage hdlMessge = ParseToUploadMessage(npoe.OperationEventArgs.DataStream);
                        if (hdlMessge != null && hdlMessge.ProcessID == hdlProc.Id)
                        {
                            // Update the status.
                            this.Progress = hdlMessge.Progress;

                            // Receive data from sub-process.
                            if (hdlMessge.Tag is CvUploadException)
                            {
                                OnProcedureAborted(new CvEventArgs(null, (CvUploadException)hdlMessge.Tag));
                            }
                            else if (hdlMessge.Tag is CvEventArgs)
                            {
                                OnMessageReceived((CvEventArgs)hdlMessge.Tag);
                            }
                            else if (hdlMessge != null)
                            {
                                OnMessageReceived(EventArgs.Empty);
                            }
                        }
                    }
                }
                // Set for every message, matched or not, so that a waiting exit handler can go on.
                hdlMutePipeMsgProc.Set();
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{5336B175-47F1-4503-8D13-4F89B364A65F}");
            }
        }

        void hdlProcess_OutputDataReceived(object sender, DataReceivedEventArgs e)
        {
            try
            {
                if (!hdlProc.HasExited)
                {
                    Console.WriteLine("Sender: {0}; Data Received: {1}", sender.ToString(), e.Data);
                }
                else
                {
                    Console.WriteLine("Process has exited.");
                }
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{8C6ED566-0755-4ce6-BA46-E5361FCF29CC}");
            }
        }

        /// <summary>
        /// The finally block raises exactly one of finished or aborted per exit. Exit code 0 means
        /// finished, and a non-zero code while stopping means an abort with
        /// OperationCanceledException. Anything else, including an exception while reading the
        /// process, means an abort with empty arguments.
        /// </summary>
        void hdlProcess_Exited(object sender, EventArgs e)
        {
            bool blSuccessful = false;
            CvEventArgs lpHdlEx = null;
            try
            {
                if (hdlProc.HasExited)
                {
                    // Returns early once the pipe handler has signalled; after the timeout the
                    // handler goes on anyway, and the result is not checked.
                    hdlMutePipeMsgProc.WaitOne(WAIT_PIPE_MESSAGE_PROCESSING_TIMEOUT, false);
                    if (hdlProc.ExitCode == 0)
                    {
                        blSuccessful = true;
                    }
                    else if (blStopping == true)
                    {
                        lpHdlEx = new CvEventArgs();
                        lpHdlEx.Exception = new OperationCanceledException();
                    }
                }
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (InvalidOperationException ioex)
            {
                string message = ioex.Message;
                // The error for a process object that no longer has a process is expected here and
                // is not logged; any other InvalidOperationException is logged.
                if (string.IsNullOrEmpty(message) || !message.ToLower().Contains("no process is associated with this object"))
                {
                    LoggerManager<CvLogger>.RecordMessage(ioex, null, @"{6D3E0D6D-F968-4AD1-86C7-EA4BB31F377F}");
                }
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, @"{3F95DE8A-EE8A-47a8-AB8D-B85B12528941}");
            }
            finally
            {
                if (blSuccessful)
                {
                    OnProcedureFinished(EventArgs.Empty);
                }
                else
                {
                    if (lpHdlEx == null)
                    {
                        OnProcedureAborted(EventArgs.Empty);
                    }
                    else
                    {
                        OnProcedureAborted(lpHdlEx);
                    }
                }
            }
        }

        /// <summary>
        /// Rewinds the stream so that a stream left at its end is read from the start. Any other
        /// object type, or a deserialization error, gives null, which the caller ignores.
        /// </summary>
        private CvUploadMessage ParseToUploadMessage(Stream stream)
        {
            try
            {
                // Jump to the beginning of the stream.
                stream.Seek(0, SeekOrigin.Begin);

                // Deserialize message from the given stream.
                BinaryFormatter formatter = new BinaryFormatter();
                var data = formatter.Deserialize(stream);
                if (data is CvUploadMessage)
                {
                    return (CvUploadMessage)data;
                }
                else
                {
                    return null;
                }
            }
            catch (ThreadAbortException tae)
            {
                throw tae;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
