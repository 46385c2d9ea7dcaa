/*
 * Runs a video conversion in an external CaptureAndConvertUtility.exe process and turns that
 * process's lifecycle into the base converter's finished and aborted notifications. Start first
 * deletes any old destination file. It then builds the command line, which also chooses a named
 * pipe path, opens a NamedPipeServer on that path, and launches the child at idle priority.
 * Progress and pre-processing state arrive over the pipe as binary-serialized CvConversionMessage
 * objects, filtered by process id; a message carrying an error tag aborts the job. On exit, the
 * Exited handler waits briefly for pipe processing, treats exit code 0 plus a non-empty
 * destination file as success, and treats anything else as an abort.
 */
using System.Diagnostics;
using System.IO;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.IPC;
using System;
using System.Runtime.CompilerServices;

namespace ElvaRia.Upload.Components.Conversion
{
	public class CvMediaWmvEncoder : CvHomeConverter {
		/// <summary>
		/// The number of milliseconds, here 10 seconds, that the Exited handler waits for the pipe
		/// handler to signal that a message was processed before it judges the outcome.
		/// </summary>
		private const int WAIT_PIPE_MESSAGE_PROCESSING_TIMEOUT = 10000;
		private const string PARA_SRC_FILE_NAME = "{1AF6956C-B83C-4c6d-8DFD-BD8B4363926D}";
		private const string PARA_DES_FILE_NAME = "{9BBC4020-89B6-4bac-BA69-455360E6DDA5}";
		private const string PARA_NATIVE_PROFILE = "{5C543F54-5A83-4162-84D7-50E07C0CE0A3}";
		private const string PARA_NAMED_PIPE_PATH_NATIVE = "{82968D20-907F-4984-B66E-83ED56E0686C}";

		#region Properties

		/// <summary>
		/// False while the child reports the Analyzing status, true after any other status. It
		/// starts as true.
		/// </summary>
		private bool blIsPreProcessCompleted;

		/// <summary>
		/// <para>Override base class property</para>
		/// <seealso cref="CvHomeConverter"/> property <see cref="CvHomeConverter.IsPreProcessCompleted">IsPreProcessCompleted</see>.
		/// </summary>
		public override bool IsPreProcessCompleted {
			get { return blIsPreProcessCompleted; }
		}

		/// <summary>
		/// The last progress value reported over the pipe. It stays at -1 until the first progress
		/// message arrives.
		/// </summary>
		private double dblProgress;

		/// <summary>
		/// <para>Override base class property</para>
		/// <seealso cref="CvHomeConverter"/> property <see cref="CvHomeConverter.Progress">Progress</see>.
		/// </summary>
		public override double Progress {
			get { return dblProgress; }
		}

		/// <summary>
		/// The folder that has to contain CaptureAndConvertUtility.exe. If the executable is not
		/// there, Start reports an abort.
		/// </summary>
		public string ExecutableDirPath { get; set; }

		#endregion

		#region Local variables

		/// <summary>
		/// Filled by GetParameterList and passed to the child as -pipe. ListenToProcessMessage
		/// opens a server on it only when it is non-empty.
		/// </summary>
		private string strNamedPipePath;
		private Process hdlProc;
		/// <summary>
		/// An auto-reset event that the pipe handler sets after each message. Because it stays set
		/// until a wait consumes it, a message handled long before exit lets the Exited handler's
		/// wait return at once.
		/// </summary>
		private System.Threading.AutoResetEvent hdlMutePipeMsgProc;
		private NamedPipeServer hdlNamedPipeServer;

		#endregion

		#region Constructors

		/// <summary>
		/// Constructor
		/// </summary>
		public CvMediaWmvEncoder()
		  : base() {
			blIsPreProcessCompleted = true;
			dblProgress = -1;
			strNamedPipePath = string.Empty;
			hdlProc = null;
			hdlMutePipeMsgProc = new System.Threading.AutoResetEvent(false);
		}

		#endregion

		#region Class functions

		/// <summary>
		/// Releases the pipe server and the child process once, guarded by the base class flag
		/// blDisposed. If the child is still running, DisposeProcess goes through Stop, so
		/// disposing can raise an aborted notification.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (blDisposed == false) {
				if (hdlNamedPipeServer != null) {
					hdlNamedPipeServer.Dispose();
				}

				DisposeProcess();
				hdlMutePipeMsgProc.Close();
				GC.Collect();
			}

			base.Dispose(disposing);
		}

		/// <summary>
		/// <para>Override base class function</para>
		/// 
		/// <seealso cref="Dispose(bool)"/>
		/// <seealso cref="CvHomeConverter"/> function <see cref="CvHomeConverter.Dispose()">Dispose()</see>.
		/// </summary>
		public override void Dispose() {
			Dispose(true);
			System.GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Stop kills a running child and reports the cancellation. The check that follows kills
		/// the child if it still reports not exited, then releases the handle and clears it so a
		/// later Start begins fresh.
		/// </summary>
		protected void DisposeProcess() {
			try {
				Stop();
				if (hdlProc != null) {
					if (hdlProc.HasExited == false) {
						hdlProc.Kill();
					}
					hdlProc.Dispose();
					hdlProc = null;
				}
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{6C2536D3-4031-4ae7-BE51-C0923A36793E}");
			}
		}

		public override void Start(object paramenter) {
			ElvaRiaPackageUtil.CvEventArgs eventArgs = null;

			try {
				// Deleting the old output first means the existence and size check in the Exited
				// handler only sees a file written by this run.
				CvFileController.DeleteFileIfExists(DestinationFilePath);
				// Clears any process left from an earlier Start, so each instance drives only one
				// child at a time.
				DisposeProcess();

				// Building the process also fills strNamedPipePath, so this call has to come
				// before ListenToProcessMessage. The pipe server is then listening before the
				// child is started.
				hdlProc = GetConversionProcess();
				if (hdlProc != null) {
					ListenToProcessMessage();

					ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>
					  .RecordMessage(null, string.Format("Start up external conversion process. Process: {0}; Profile: {1}; Parameters: {2}",
																						   hdlProc.StartInfo.FileName, this.ConversionProfile, hdlProc.StartInfo.Arguments),
					  "{2315EA7C-452B-4ba6-9F84-6D9B53AEB255}");

					hdlProc.Start();

					// Priority settings need a started process, so they come after Start. The Idle
					// class runs the conversion only when the machine has nothing else to do.
					hdlProc.PriorityBoostEnabled = true;
					hdlProc.PriorityClass = System.Diagnostics.ProcessPriorityClass.Idle;
				} else {
					ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>
					  .RecordMessage(null, string.Format("Cannot get process for conversion. File: {0}", SourceFilePath), "{BDEEF256-1167-48d6-B228-076CAEE4F8B1}");

					// A null process means the executable was missing or the start info could not
					// be built. The failure is reported as an abort rather than thrown to the
					// caller.
					eventArgs = new ElvaRiaPackageUtil.CvEventArgs();
					eventArgs.Exception = new Exception("Cannot get process for conversion.");

					OnProcedureAborted(eventArgs);
				}

			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{85E5B679-6957-4a4d-849A-AA24A190305F}");

				// Any failure while starting is logged and reported as an abort carrying the
				// original exception, instead of reaching the caller.
				eventArgs = new ElvaRiaPackageUtil.CvEventArgs();
				eventArgs.Exception = exp;

				OnProcedureAborted(eventArgs);
			}
		}

		public override void Stop() {
			try {
				if (hdlProc != null && hdlProc.HasExited == false) {
					// blStopping marks a requested stop. If the child then exits with a non-zero
					// code, the Exited handler reports an OperationCanceledException instead of an
					// empty abort.
					blStopping = true;
					hdlProc.Kill();

					OnProcedureAborted(new ElvaRiaPackageUtil.CvEventArgs(null, new System.OperationCanceledException()));
				}
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{3AD2A89A-40DB-44d8-8E2C-E6F72F4FCE19}");
			}
		}

		/// <summary>
		/// Abort has no separate path; it stops the child exactly as Stop does.
		/// </summary>
		public override void Abort() {
			Stop();
		}

		public override void WaitForFinish() {
			try {
				if (hdlProc != null && hdlProc.HasExited == false) {
					// Blocks with no timeout until the child exits. It returns at once when no
					// process was started or the child has already ended.
					hdlProc.WaitForExit();
				}
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{AB0B9DAE-8205-4270-BD3A-5269EB302FBE}");
			}
		}

		#endregion

		#region Local functions

		private Process GetConversionProcess() {
			// Returns a configured but not yet started process, or null when no start info could
			// be built or an error occurs.
			Process hdlRetProc = null;
			System.Diagnostics.ProcessStartInfo clStartInfo = null;

			try {
				clStartInfo = GetProcessStartInfo();
				if (clStartInfo != null) {
					hdlRetProc = new Process();
					hdlRetProc.StartInfo = clStartInfo;
					// Without EnableRaisingEvents the Exited event would not fire, and the job
					// would never report its outcome.
					hdlRetProc.EnableRaisingEvents = true;
					hdlRetProc.OutputDataReceived += new System.Diagnostics.DataReceivedEventHandler(hdlProcess_OutputDataReceived);
					hdlRetProc.Exited += new EventHandler(hdlProcess_Exited);
				} else {
					ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>
					  .RecordMessage(null, string.Format("Cannot get process start up info. File: {0}", SourceFilePath), "{60558FC8-35FD-4738-93F0-2B30AFB6F1F9}");
				}
				return hdlRetProc;
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{7FA130E2-6C37-4fcf-9317-6D6A91B331A4}");
				return null;
			}
		}

		private ProcessStartInfo GetProcessStartInfo() {
			string strExePath = null;
			string strParaList = null;
			ProcessStartInfo clRetObj = null;

			try {
				strExePath = GetExecutablePath();
				// A missing executable is only logged. The start info stays null, so Start reports
				// an abort and no pipe path is chosen.
				if (File.Exists(strExePath) == false) {
					ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>
					  .RecordMessage(null, string.Format("Cannot find the program for conversion. Program: {0}; File: {1}", strExePath, SourceFilePath), "{1C30EE9F-2576-47ec-A79E-C2EBA22E6711}");

				} else {
					strParaList = GetParameterList();
					clRetObj = CvSubProcessController.GetStandardStartInfo(strExePath, strParaList);
				}

				return clRetObj;
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{2A0E69B7-0E31-461e-BCFE-39C2B3E32EE8}");
				return null;
			}
		}

		/// <summary>
		/// Builds the argument string by appending flag and value pairs, each value quoted. Because
		/// it starts from an empty string, the result begins with a space, e.g. ' -cmd video -src
		/// "C:\in.avi" -profiletype "2" -des "C:\out.wmv" -pipe "&lt;pipe path&gt;"'.
		/// </summary>
		private string GetParameterList() {
			string strRetParaList = string.Empty;

			try {
				// Media kind
				strRetParaList = string.Format("{0} {1} {2}", strRetParaList, "-cmd", "video");

				// Source
				strRetParaList = string.Format("{0} {1} {2}", strRetParaList, "-src", AddQuoteToParameter(SourceFilePath));

				// Profile Type
				strRetParaList = string.Format("{0} {1} {2}", strRetParaList, "-profiletype", AddQuoteToParameter(2.ToString()));

				// Destination
				strRetParaList = string.Format("{0} {1} {2}", strRetParaList, "-des", AddQuoteToParameter(DestinationFilePath));

				// Named pipe
				strNamedPipePath = NamedPipeServer.GetLocalPipePath(null);
				// A new local pipe path is stored in the field so ListenToProcessMessage opens a
				// server on the same path the child receives.
				strRetParaList = string.Format("{0} {1} {2}", strRetParaList, "-pipe", AddQuoteToParameter(strNamedPipePath));

				return strRetParaList;
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{1337ADF1-EFE8-4364-AE53-6483B78CB541}");
				// On error this returns an empty argument string instead of throwing.
				return string.Empty;
			}
		}

		private string GetExecutablePath() {
			return Path.Combine(ExecutableDirPath, "CaptureAndConvertUtility.exe");
		}

		/// <summary>
		/// Wraps a value in double quotes so a path containing spaces stays one argument. A null
		/// value is returned unchanged and then formats as nothing.
		/// </summary>
		private string AddQuoteToParameter(string lpStrParaElement) {

			if (lpStrParaElement != null) {
				lpStrParaElement = string.Format("\"{0}\"", lpStrParaElement);
			}
			return lpStrParaElement;
		}

		private void ListenToProcessMessage() {
			try {
				// With an empty path no server is created, so no progress or error messages will
				// arrive.
				if (strNamedPipePath.Length > 0) {
					hdlNamedPipeServer = new NamedPipeServer(strNamedPipePath);
					hdlNamedPipeServer.DataReceived += new EventHandler(hdlNamedPipeServer_DataReceived);
					hdlNamedPipeServer.StartListening();
				}
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{AF7F1A38-394E-45bc-8136-2E59ADA83F6A}");
			}
		}

		/// <summary>
		/// Rewinds the stream and deserializes one object from it. Returns null when the object is
		/// not a CvConversionMessage or when deserialization fails; a null result also ends here,
		/// because its GetType call throws.
		/// </summary>
		private CvConversionMessage ParseToConversionMessage(Stream lpHdlDataStream) {
			object retObj = null;
			CvConversionMessage outConvMsg = null;

			try {
				lpHdlDataStream.Seek(0, SeekOrigin.Begin);
				System.Runtime.Serialization.Formatters.Binary.BinaryFormatter formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
				retObj = formatter.Deserialize(lpHdlDataStream);

				if (typeof(CvConversionMessage).IsAssignableFrom(retObj.GetType()) == true) {
					outConvMsg = (CvConversionMessage)retObj;
				}

				return outConvMsg;
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception) {
				return null;
			}
		}
		#endregion

		#region Process control

		/// <summary>
		/// Only writes the child's output lines to the console; it does not affect progress or the
		/// outcome.
		/// </summary>
		private void hdlProcess_OutputDataReceived(object sender, DataReceivedEventArgs e) {
			try {
				if (hdlProc.HasExited == false) {
					Console.WriteLine("Sender: {0}; Data Received: {1}", sender.ToString(), e.Data);
				} else {
					Console.WriteLine("Process has exited.");
				}
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{679C7D3A-8F52-4d54-B370-680E687E6D19}");
			}
		}

		private void hdlNamedPipeServer_DataReceived(object sender, EventArgs e) {
			NamedPipeOperationEventArgs clEventArgs = null;
			CvConversionMessage convProcMsg = null;

			try {
				// Event arguments of any other type leave convProcMsg null, so the message is only
				// acknowledged.
				if (e != null && e is NamedPipeOperationEventArgs) {
					clEventArgs = (NamedPipeOperationEventArgs)e;
					convProcMsg = ParseToConversionMessage(clEventArgs.OperationEventArgs.DataStream);
				}

				// Messages whose process id differs from the current child's are ignored.
				if (convProcMsg != null && convProcMsg.ProcessID == hdlProc.Id) {
					if (convProcMsg.Tag == null) {
						// A message without a tag is a progress update: Analyzing marks
						// pre-processing as running, and any other status marks it complete.
						if (convProcMsg.Status == ConversionStaus.Analyzing) {
							blIsPreProcessCompleted = false;
						} else {
							blIsPreProcessCompleted = true;
						}
						dblProgress = convProcMsg.Progress;
						hdlSignal.Set();// Release the mutex

					} else if (convProcMsg.Tag is CvDvrError) {
						//Convert failed.
						OnProcedureAborted(new ElvaRiaPackageUtil.CvEventArgs(null, (CvDvrError)convProcMsg.Tag));
					}
				}
				// Set for every handled message, matched or not, so the Exited handler can stop
				// waiting. If an exception occurs before this line, the event is skipped and that
				// wait runs to its timeout.
				hdlMutePipeMsgProc.Set();
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{1E895DB4-F59F-49e5-9F4E-09B5BC3A0D65}");
			}
		}

		private void hdlProcess_Exited(object sender, EventArgs e) {
			bool blIsFinished = false;
			FileInfo clDestFile = null;
			ElvaRiaPackageUtil.CvEventArgs eventArgs = null;

			try {
				if (hdlProc.HasExited == true) {
					// Waits up to 10 seconds so a final error message from the pipe can raise its
					// abort before the exit code is judged. The result of the wait is ignored.
					hdlMutePipeMsgProc.WaitOne(WAIT_PIPE_MESSAGE_PROCESSING_TIMEOUT, false);

					// Exit code 0 alone is not success: the destination file must also exist and
					// be longer than 0 bytes.
					if (hdlProc.ExitCode == 0) {
						try {
							// If the ExitCode is 0, I will claim the conversion finished.
							clDestFile = new FileInfo(DestinationFilePath);
							if (clDestFile.Exists == true) {
								if (clDestFile.Length > 0) {
									blIsFinished = true;
								} else {
									ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>
									  .RecordMessage(null, string.Format("Destination file size is 0. Destination: {0}; Source: {1}", DestinationFilePath, SourceFilePath), "{1DAC1F87-3F07-43d1-9271-73EEE45A6A11}");

									eventArgs = new ElvaRiaPackageUtil.CvEventArgs();
									eventArgs.Exception = new CvDvrError(string.Format("Destination file size is 0. Destination: {0}; Source: {1}", DestinationFilePath, SourceFilePath));
								}

							} else {
								ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>
								  .RecordMessage(null, string.Format("Cannot find the converted file. Destination: {0}; Source: {1}", DestinationFilePath, SourceFilePath), "{A828B73B-CF84-4de9-8330-BF255747DBC4}");

								eventArgs = new ElvaRiaPackageUtil.CvEventArgs();
								eventArgs.Exception = new CvDvrError(string.Format("Cannot convert file. Source: {0}", SourceFilePath));
							}
						} catch (System.Threading.ThreadAbortException exp) {
							//Do not capture the ThreadAbortException.
							throw exp;
						} catch (Exception exp) {
							ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, string.Format("Error occurred while verifying the converted file. Destination: {0}; Source: {1}", DestinationFilePath, SourceFilePath), "{936BE94B-2FDD-48de-A512-B9E21789C188}");

							eventArgs = new ElvaRiaPackageUtil.CvEventArgs();
							eventArgs.Exception = exp;
						}

					} else if (blStopping == true) {
						// A non-zero exit after Stop is reported as a cancellation. Any other
						// non-zero exit leaves eventArgs null.
						eventArgs = new ElvaRiaPackageUtil.CvEventArgs();
						eventArgs.Exception = new System.OperationCanceledException();
					}
				}
			} catch (System.Threading.ThreadAbortException exp) {
				//Do not capture the ThreadAbortException.
				throw exp;
			} catch (Exception exp) {
				ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(exp, null, "{1469F101-56CE-4f9d-8F53-528B8B60EBDD}");
			} finally {
				// The finally block makes this handler raise exactly one notification. It raises
				// finished only when the file check passed. Otherwise it raises aborted, with the
				// collected error, or with EventArgs.Empty when none was recorded, e.g. a non-zero
				// exit without a stop.
				if (blIsFinished == true) {
					OnProcedureFinished(EventArgs.Empty);

				} else
					if (eventArgs == null) {
						OnProcedureAborted(EventArgs.Empty);
					} else {
						OnProcedureAborted(eventArgs);
					}
			}
		}

		#endregion
	}
}
