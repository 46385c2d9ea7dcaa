/*
 * Runs an external utility as a child process to make cover images, video thumbnails and uploads,
 * passing each job as command-line arguments. Each public job builds an argument string of quoted
 * values. StartProcess then disposes any previous child, builds a fresh Process for the executable
 * in ExecutableDirPath and starts it, and WaitForProcessFinishes blocks until that child exits.
 * The single hdlProc field holds the current child, so jobs on one instance run one after another
 * and each replaces the last. A timeout can be registered on the thread pool, and when it fires
 * its callback kills whatever child hdlProc holds. Most methods log and swallow ordinary
 * exceptions but rethrow thread aborts.
 */
namespace ElvaRia.Upload.Components.Controller
{
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Threading;
    using CaptureAndConvert;
    using ElvaRiaPackageUtil;

    public class CvCaptureAndConvertUtilController : CvController
    {
        #region Non-Public Fields

        public const string PROCESS_EXE_FILE_NAME = "CaptureAndConvertUtility.exe";

        /// <summary>
        /// Default used by the parameterless SetProcessTimeout: 2 * 60 * 1000 = 120000
        /// milliseconds, or two minutes.
        /// </summary>
        private const long DEFAULT_PROCESS_TIMEOUT = 2 * 60 * 1000;

        #endregion
            
        #region Constructor

        public CvCaptureAndConvertUtilController()
        {
            // Passed as the state object when the timeout wait is registered; the callback does
            // not read it.
            hdlState = new object();
            hdlProc = null;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Directory that holds the utility, also used as the child's working directory. It must be
        /// set before a job runs: with null, Path.Combine throws, GetProcessStartInfo logs the
        /// error and returns null, and no process starts.
        /// </summary>
        public string ExecutableDirPath { get; set; }

        #endregion

        #region Public Function

        /// <summary>
        /// Failures are logged inside the helpers and not returned, and the exit code is not read,
        /// so the caller gets no status for the conversion.
        /// </summary>
        public void CreateCoverImage(string lpStrSrcImageFilePath, string lpStrDesImageFilePath)
        {
            try
            {       
                CreateImageFromProcess("CreateCoverImage", lpStrSrcImageFilePath, lpStrDesImageFilePath);
            }
            catch(ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{194267A8-D33B-4fc2-8AA0-C5DA2644DF27}");
            }
        }

        /// <summary>
        /// Same flow as CreateCoverImage, with the method name CreateThumbnailImage and a video
        /// file as the source.
        /// </summary>
        public void CreateThumbnailImage(string lpStrSrcVideoFilePath, string lpStrDesImageFilePath)
        {
            try
            {
                CreateImageFromProcess("CreateThumbnailImage", lpStrSrcVideoFilePath, lpStrDesImageFilePath);
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{4E3F2567-8826-4e96-9BB5-BFDEF84D1474}");
            }
        }

        /// <summary>
        /// True only when the utility ran and exited with 0, the code it gives a finished upload.
        /// </summary>
        public bool UploadFile(string lpStrFilePath, string lpStrChecksum)
        {
            string para = null;

            try
            {
                // Example: the file C:\a b.mp4 and the checksum abc give -cmd upload -src "C:\a
                // b.mp4" -checksum "abc". A null or empty value becomes an empty string, which
                // leaves its flag with no value.
                para = string.Format(@"-cmd upload -src {0} -checksum {1}", GetQuotedParameter(lpStrFilePath), GetQuotedParameter(lpStrChecksum));
                StartProcess(para);
                WaitForProcessFinishes();
                // hdlProc is null when the executable was missing or no start info could be built,
                // and that counts as failure. If Start threw, hdlProc holds an unstarted Process,
                // reading ExitCode throws, and the catch returns false.
                return hdlProc != null && hdlProc.ExitCode == 0;
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{1DD9DAA2-11F0-409e-8D19-3C069F6A3547}");
                return false;
            }
        }

        public void SetProcessTimeout(long lngMillisecond)
        {
            try
            {
                // Unregistering first keeps at most one timeout registration alive from this
                // method. Passing null asks for no signal when the unregistration completes.
                RegisteredWaitHandle?.Unregister(null);

                // SignalHandle is not set in the code shown. The wait fires once (executeOnlyOnce is
                // true), and on timeout the callback kills the current process.
                RegisteredWaitHandle = ThreadPool.RegisterWaitForSingleObject(SignalHandle, hdlProc_WaitOrTimerCallback, hdlState, lngMillisecond, true);
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{C5115BC8-765C-45b8-A9E6-826F47DD2706}");
            }
        }

        public void SetProcessTimeout()
        {
            try
            {
                SetProcessTimeout(DEFAULT_PROCESS_TIMEOUT);
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{0CE58E7F-85E8-4350-96F6-9016E0EAE418}");
            }
        }

        /// <summary>
        /// Kills the current child if it is still running and does nothing when there is no child.
        /// HasExited throws for a Process that was never started, and that exception is logged
        /// here.
        /// </summary>
        public void StopProcess()
        {
            try
            {
                if (hdlProc != null)
                {
                    if (!hdlProc.HasExited)
                    {
                        hdlProc.Kill();
                    }
                }
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{744E1682-D3D1-4606-B770-5DC7EC74F1D0}");
            }
        }
        #endregion

        #region Non-Public Functions

        /// <summary>
        /// On the first dispose (blDisposed false), the child is killed and released before the
        /// base class disposes. This happens whatever the value of disposing is.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!blDisposed)
            {
                DisposeProcess();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Kills the child if it is running, detaches the output handler and disposes the Process.
        /// The finally clears hdlProc even when a step throws, so later calls see no child.
        /// </summary>
        private void DisposeProcess()
        {
            try
            {
                StopProcess();

                if (hdlProc != null)
                {
                    // Removing a handler that was never added has no effect, so this step is
                    // harmless when output was not hooked up.
                    hdlProc.OutputDataReceived -= ProcessDataReceived;

                    hdlProc.Dispose();
                }
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{F937FC2F-D285-4094-8675-FFD7D7745CCF}");
            }
            finally
            {
                hdlProc = null;
            }
        }

        /// <summary>
        /// Example: the method CreateCoverImage, the source in.jpg and the destination out.jpg give
        /// -cmd image -method "CreateCoverImage" -src "in.jpg" -des "out.jpg". The utility is then
        /// run and waited on.
        /// </summary>
        private void CreateImageFromProcess(string lpStrMethodName, string lpStrSrcFilePath, string lpStrDesImageFilePath)
        {
            string para = null;

            try
            {
                para = string.Format(@"-cmd image -method {0} -src {1} -des {2}", GetQuotedParameter(lpStrMethodName), GetQuotedParameter(lpStrSrcFilePath), GetQuotedParameter(lpStrDesImageFilePath));
                StartProcess(para);
                WaitForProcessFinishes();
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{5E260F27-2F76-46b5-8309-0EDF1664E407}");
            }
        }

        /// <summary>
        /// Blocks the calling thread with no time limit until the child exits, and does nothing
        /// when no child exists. A kill through StopProcess, for example from the timeout callback,
        /// is what ends a hung child early.
        /// </summary>
        private void WaitForProcessFinishes()
        {
            try
            {
                if (hdlProc != null)
                {
                    if (!hdlProc.HasExited)
                    {
                        hdlProc.WaitForExit();
                    }
                }
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{FEEEEA36-F16A-4828-BB72-B058396413C6}");
            }
        }

        /// <summary>
        /// The previous child is disposed first, so hdlProc does not go on pointing at the old
        /// process. A new child is then built and started. When the executable is missing, hdlProc
        /// stays null and nothing runs.
        /// </summary>
        private void StartProcess(string lpStrArgs)
        {
            try
            {
                DisposeProcess();
                hdlProc = GetCacProcess();

                if (hdlProc != null)
                {
                    hdlProc.StartInfo.Arguments = lpStrArgs;
                    // If Start throws, the exception is logged and hdlProc is left holding the
                    // unstarted Process, which UploadFile later treats as failure.
                    hdlProc.Start();
                }
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{0C478BE8-64AC-483a-881A-90DFFC8253B9}");
            }
        }

        /// <summary>
        /// Wraps the start info in a new Process that has not been started. Returns null when no
        /// start info could be built.
        /// </summary>
        private Process GetCacProcess()
        {
            Process proc = null;
            ProcessStartInfo info = null;

            try
            {
                info = GetProcessStartInfo();
                if (info != null)
                {
                    proc = new Process();
                    proc.StartInfo = info;
                }

                return proc;
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{4CA2FE67-BC34-4313-8F12-CEA6F4F21507}");
                return null;
            }
        }

        /// <summary>
        /// Returns start info for the utility in ExecutableDirPath, with that directory as the
        /// working directory. Returns null when the file is missing, in which case the path is
        /// logged, or when the path cannot be combined.
        /// </summary>
        private ProcessStartInfo GetProcessStartInfo()
        {
            string filePath = null;
            ProcessStartInfo info = null;

            try
            {
                filePath = Path.Combine(ExecutableDirPath, PROCESS_EXE_FILE_NAME);

                if (File.Exists(filePath))
                {
                    // The arguments start empty here; StartProcess sets them just before Start.
                    info = CvSubProcessController.GetStandardStartInfo(filePath, string.Empty);
                    info.WorkingDirectory = ExecutableDirPath;
                }
                else
                {
                    CvLogger.RecordMessage(null, string.Format("Cannot find program to execute command. File: {0}", filePath), "{3B8B2ABB-F26F-471b-81FB-150DF74E5BD2}");
                }

                return info;
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{E3EE77BF-50DE-4ccb-94F8-DD4AA92AA671}");
                return null;
            }
        }

        /// <summary>
        /// Wraps a value in double quotes so that a path with spaces stays one argument, for
        /// example C:\My Files\a.jpg becomes "C:\My Files\a.jpg". Null or empty input gives an
        /// empty string.
        /// </summary>
        private string GetQuotedParameter(string lpStrPara)
        {
            string quotedPara = string.Empty;

            try
            {
                if (lpStrPara != null && lpStrPara.Length > 0)
                {
                    quotedPara = string.Format("\"{0}\"", lpStrPara);
                }

                return quotedPara;
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{71FAFD21-DCB1-4c26-A493-DB629395A2E6}");
                return string.Empty;
            }
        }
        #endregion

        #region Event Functions

        /// <summary>
        /// Thread-pool callback for the registered wait. On timeout it logs and kills the current
        /// child, which lets a blocked WaitForProcessFinishes return. In either case it then
        /// unregisters the wait.
        /// </summary>
        protected void hdlProc_WaitOrTimerCallback(object state, bool blTimeout)
        {
            try
            {
                if (blTimeout)
                {
                    CvLogger.RecordMessage(null, "Process timeout. Stopping process.", "{256A71A7-291C-4100-870B-CFEDADDEA9FA}");
                    StopProcess();
                }

                RegisteredWaitHandle?.Unregister(null);
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{99A431BE-B9F2-47c0-A849-CE634C8B966B}");
            }
        }

        /// <summary>
        /// Output handler that logs each line while the sending process runs, or the process id
        /// once it has exited. A sender that is not a Process is ignored.
        /// </summary>
        private void ProcessDataReceived(object sender, DataReceivedEventArgs e)
        {
            Process proc = null;
            
            try
            {
                if (sender != null && sender is Process)
                {
                    proc = (Process)sender;

                    if (!proc.HasExited)
                    {
                        CvLogger.RecordMessage(null, string.Format("Sender: {0}; System.EventArgs: {1}", sender.ToString(), e.Data.ToString()), "{BF793064-CC00-4312-A01A-EF1B49A111D3}");
                    }
                    else
                    {
                        CvLogger.RecordMessage(null, string.Format("Process has exited. Process: {0}", proc.Id), "{75B3F73B-68F3-4e42-9186-332E599E29C3}");
                    }
                }
            }
            catch (ThreadAbortException eT)
            {
                throw eT;
            }
            catch (Exception eX)
            {
                CvLogger.RecordMessage(eX, null, "{F305D62F-2CC0-4040-8F10-0EB54301883F}");
            }
        }
        #endregion

        #region Non-Public Fields

        private object hdlState;

        /// <summary>
        /// The current child process. It is null before StartProcess builds one and after
        /// DisposeProcess.
        /// </summary>
        private Process hdlProc;

        #endregion
    }
}
