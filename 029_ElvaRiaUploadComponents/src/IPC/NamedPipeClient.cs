using System;
using System.Threading;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

using System.Reflection; // For CvLogger users to target the reflection strack trace.
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.IPC
{
	/// <summary>
	/// Represents the client process on the named pipeline. It implements the functions to create a pipeline,
	/// send and receive data via the pipeline.
	/// </summary>
	public class NamedPipeClient : NamedPipe
	{
        private const uint GENERIC_READ = (0x80000000);
        private const uint GENERIC_WRITE = (0x40000000);
        private const uint OPEN_EXISTING = 3;
        private const uint FILE_FLAG_OVERLAPPED = (0x40000000);

        [DllImport("kernel32.dll", SetLastError=true)]
        public static extern SafeFileHandle CreateFile(
            String pipeName,
            UInt32 dwDesiredAccess,
            UInt32 dwShareMode,
            IntPtr lpSecurityAttributes,
            UInt32 dwCreationDisposition,
            UInt32 dwFlagsAndAttributes,
            IntPtr hTemplate);

		#region Initializers
		/// <summary>
		/// Initializes a new instance of NamedPipelineClient class.
		/// </summary>
		/// <param name="lpStrServerPipeName">The name of the server's named pipeline.</param>
		public NamedPipeClient(string lpStrServerPipeName)
			: base(lpStrServerPipeName)
		{
		}
		#endregion

		#region Methods
		/// <summary>
		/// Create a pipeline for communication with the server via a named pipeline.
		/// </summary>
		protected override void CreatePipe()
		{
			bool bRet = false;
			try
			{
				this.intStatus = PipeStatus.Connecting;

                // Share mode 0 opens the pipe exclusively, and OPEN_EXISTING means the server must
                // already have created it; otherwise an invalid handle comes back.
                hdlSvrPipe = CreateFile(
                        strSvrPipeName,
                        GENERIC_READ | GENERIC_WRITE,
                        0,
                        IntPtr.Zero,
                        OPEN_EXISTING,
                        FILE_FLAG_OVERLAPPED,
                        IntPtr.Zero);

				// CreateFile reports failure through an invalid handle rather than an exception,
				// so success is judged here.
				if (!hdlSvrPipe.IsInvalid)
				{
					// Connection time is kept in ticks, taken only once the handle is valid.
					this.lngTimeConnected = DateTime.Now.Ticks;
					this.intStatus = PipeStatus.Created;
					bRet = true;
				}
			}
			catch (System.Threading.ThreadAbortException ex)
			{
				// Thread aborts are passed on rather than logged as ordinary failures.
				throw ex;
			}
			catch (Exception ex)
			{
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{1B2D94A4-6FB9-412a-8421-BF7A3CF5D353}");
			}
			finally
			{
				// Any path without a valid handle, whether failure or exception, leaves the status
				// Inactive rather than Connecting.
				if (!bRet) this.intStatus = PipeStatus.Inactive;
			}
		}
		#endregion

		#region IDisposable Members
		/// <summary>
		/// <c>Dispose()</c> checks if the instance has been disposed. If not, it disposes the instance.
		/// </summary>
		/// <param name="disposing">
		/// Indicate whether it should release unmanaged resources.
		/// </param>
		protected override void Dispose(bool disposing)
		{
			if (!this.blDisposed)
			{
			}

			base.Dispose(disposing);
		}

		#endregion
	}
}
