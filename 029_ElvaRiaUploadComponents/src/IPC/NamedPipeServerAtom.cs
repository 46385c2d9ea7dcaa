using System;
using System.Threading;
using System.Runtime.InteropServices;
using ElvaRiaPackageUtil.Log;
using Microsoft.Win32.SafeHandles;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Components.IPC
{
	public class NamedPipeServerAtom : NamedPipe
	{
		// Local winapi constants
		private const uint DUPLEX = 0x00000003; // local win32 Const that signifies duplex (inbound & outbound)
		private const uint FILE_FLAG_OVERLAPPED = 0x40000000; // local win32 Const that signifies asynchronous writing
		private const int ERROR_PIPE_CONNECTED = 535; // local win32 Const that signifies a client is already connected

		// Local winapi message
		[DllImport("kernel32.dll", SetLastError = true)]public static extern SafeFileHandle CreateNamedPipe(string pipeName, uint dwOpenMode, uint dwPipeMode, uint nMaxInstances, uint nOutBufferSize, uint nInBufferSize, uint nDefaultTimeOut, IntPtr lpSecurityAttributes);
		[DllImport("kernel32.dll", SetLastError = true)]public static extern int ConnectNamedPipe(SafeFileHandle hNamedPipe, IntPtr lpOverlapped);

		#region " Constructors"

        protected NamedPipeServerAtom()
        {
        }

		internal NamedPipeServerAtom(string lpStrServerPipeName) : base(lpStrServerPipeName)
        {
		}
		#endregion " Constructors"

		#region " NamedPipeServer Member Methods"

		/// <summary>
		/// NamedPipeServer method. Begin to create a new named pipe that is used for both sync and async IO.
		/// </summary>
		protected override void CreatePipe()
		{
			bool blSuccess = false;
			try
			{
				intStatus = PipeStatus.Connecting;

				// Create the Named Pipe for asynchronous read & write.
				hdlSvrPipe = CreateNamedPipe(strSvrPipeName, (DUPLEX | FILE_FLAG_OVERLAPPED), 0, CvConstants.MAX_NUM_CONNECTION_TO_PIPE, CvConstants.PIPE_DATA_BUFFER_SIZE, CvConstants.PIPE_DATA_BUFFER_SIZE, 0, IntPtr.Zero);
				if (hdlSvrPipe.IsInvalid == true) {
					throw new Exception(System.String.Format(@"Unable to create server pipe. Pipe: {0}", strSvrPipeName));
				}

				intStatus = PipeStatus.Created;
				blSuccess = true;
			}
			catch (ThreadAbortException errThreadAbort) {
				throw errThreadAbort;
			}
			catch (Exception ex) {
				CvLogger.RecordMessage(ex, null, "{153E6378-DDAF-48cf-9244-8803F07B4F9F}");
			}
			finally
			{
				// Any failure, including a logged exception that is swallowed here, returns the
				// status to Normal, so callers see Created only after a valid handle exists.
				if (blSuccess == false) {
					intStatus = PipeStatus.Normal;
				}
			}
		}

		/// <summary>
		/// NamedPipeServer method. Wait for client's connection.
		/// </summary>
		public bool WaitForConnection()
		{
			try
			{
				// With a null overlapped pointer this call blocks until a client connects, even
				// though the pipe was opened for overlapped IO.
				int intReturn = ConnectNamedPipe(hdlSvrPipe, IntPtr.Zero);
				if (intReturn == 0 && Marshal.GetLastWin32Error() == ERROR_PIPE_CONNECTED) {
					intReturn = 1;
				}

				// Zero from ConnectNamedPipe is failure unless a client was already connected;
				// a connected time of 0 marks "not connected".
				if (intReturn == 0) {
					lngTimeConnected = 0;
				}
				else {
					lngTimeConnected = DateTime.Now.Ticks;
				}

				return intReturn == 0 ? false : true;
			}
			catch (ThreadAbortException errThreadAbort) {
				throw errThreadAbort;
			}
			catch (Exception ex) {
				CvLogger.RecordMessage(ex, null, "{13007C5C-CD6F-4c71-95D3-E7740FD793BC}");
				return false;
			}
		}
		#endregion " NamedPipeServer Member Methods"
	}
}
