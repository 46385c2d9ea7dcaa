/*
 * Defines an abstract base for upload procedures, with an exception type for upload errors
 * alongside. Subclasses supply Start, Stop, Abort and WaitForFinish, and the protected On methods
 * raise the started, aborted, finished and message events to subscribers. It also keeps a handled
 * flag written by atomic exchange, an absolute source path, a free Tag object and the standard
 * dispose pattern.
 */
using System;
using System.IO;
using System.Threading;

using ElvaRia.Upload.Components.Controller;

namespace ElvaRia.Upload.Components.Net
{
	public abstract class CvHomeUploader : IProcedureController, IDisposable
	{
		#region member variables

		private bool disposed;

		/*
		 * Thread-safe handled flag, set/get its value using Interlocked.Exchange method, possible values are
		 * 		0 - unhandled
		 * 		1 - handled
		 */
		private int intHandled;

		private string strSrcFilePath;

		#endregion


		#region abstract methods

		public abstract void Start(object parameter);

		public abstract void Stop();

		public abstract void Abort();

		public abstract void WaitForFinish();

		#endregion // abstract methods


		#region custom events

		public event EventHandler ProcedureStarted;

		public event EventHandler ProcedureAborted;

		public event EventHandler ProcedureFinished;
		
		public event EventHandler MessageReceived;

		#endregion // custom events


		#region properties

		/// <summary>
		/// Only 0 or 1 is ever stored, so the getter's zero test maps the int back to a bool.
		/// </summary>
		public bool Handled
		{
			get
			{
				// 0: false; 1: true
				if (intHandled == 0) {
					return false;
				}

				return true;
			}

			set
			{
				// Atomically set the value of the flag
				if (value) {
					Interlocked.Exchange(ref intHandled, 1);
				} else {
					Interlocked.Exchange(ref intHandled, 0);
				}
			}
		}

		public string SourceFilePath
		{
			get
			{
				return strSrcFilePath;
			}

			set
			{
				if (value == null) {
					throw new System.ArgumentNullException("Source file path cannot be null.");
				}

				// Whitespace-only input such as "   " trims to length 0 and is rejected here.
				if (value.Trim().Length == 0) {
					throw new System.ArgumentException("No source file is provided.");
				}

				// A relative value such as "a.cv" is resolved against the current directory and
				// stored as an absolute path.
				strSrcFilePath = Path.GetFullPath(value);
			}
		}

		public object Tag { get; set; }

		#endregion // properties


		public CvHomeUploader()
		{
			disposed = false;
			intHandled = 0;
			// Starts empty, so the getter returns an empty string until a path is set.
			strSrcFilePath = string.Empty;
		}

		~CvHomeUploader()
		{
			Dispose(false);
		}

		public void Dispose()
		{
			Dispose(true);

			// Stops the finalizer from running Dispose(false) again after an explicit dispose.
			GC.SuppressFinalize(this);
		}
		protected virtual void Dispose(bool disposing)
		{
			if (!disposed) {
			}

			disposed = true;
		}


		#region OnEvent()

		protected virtual void OnProcedureStarted(EventArgs e)
		{
			// Skips raising when no handler is attached, avoiding a call on a null delegate.
			if (ProcedureStarted != null) {
				ProcedureStarted(this, e);
			}
		}

		protected virtual void OnProcedureAborted(EventArgs e)
		{
			if (ProcedureAborted != null) {
				ProcedureAborted(this, e);
			}
		}

		protected virtual void OnProcedureFinished(EventArgs e)
		{
			if (ProcedureFinished != null) {
				ProcedureFinished(this, e);
			}
		}
		
		protected virtual void OnMessageReceived(EventArgs e)
		{
			if (MessageReceived != null) {
				MessageReceived(this, e);
			}
		}

		#endregion // OnEvent()
	}

	[Serializable]
	public class CvUploadException : Exception
	{
		public CvUploadException() :
			base()
		{
		}

		public CvUploadException(string message) :
			base(message)
		{
		}

		public CvUploadException(string message, Exception innerException) :
			base(message, innerException)
		{
		}

		/// <summary>
		/// Rebuilds the exception from serialized data when it is deserialized.
		/// </summary>
		public CvUploadException(System.Runtime.Serialization.SerializationInfo info,
			System.Runtime.Serialization.StreamingContext context) :
			base(info, context)
		{
		}
	}
}
