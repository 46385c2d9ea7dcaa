using System;
using System.IO;

using System.Reflection; // For CvLogger users to target the reflection strack trace.
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.IPC
{
	/// <summary>
	/// Represents the event argument of the named pipe operation event.
	/// </summary>
	public class NamedPipeOperationEventArgs : EventArgs, INamedPipeInfo
	{
		/// <summary>
		/// Both fields may stay null when the parameterless or single-argument constructor is used.
		/// </summary>
		private NamedPipe hdlNamedPipeEntity = null;
		private OperationEventArgs hdlOpEventArgs = null;

		/// <summary>
		/// Gets/sets the named pipe entity.
		/// </summary>
		public NamedPipe NamedPipeEntity
		{
			get { return hdlNamedPipeEntity; }
			set { hdlNamedPipeEntity = value; }
		}

		/// <summary>
		/// Gets/sets the operation event argument.
		/// </summary>
		public OperationEventArgs OperationEventArgs
		{
			get { return hdlOpEventArgs; }
			set { hdlOpEventArgs = value; }
		}

		#region Constructor
		/// <summary>
		/// Initializes a new instance of NamedPipeOperationEventArgs class.
		/// </summary>
		internal NamedPipeOperationEventArgs()
		{
			// Resets both fields so chained constructors start from null and only set what they
			// receive.
			hdlNamedPipeEntity = null;
			hdlOpEventArgs = null;
		}

		/// <summary>
		/// Initialize a new instance of NamedPipeOperationEventArgs class.
		/// </summary>
		/// <param name="lpHdlPipeEntity">The named pipeline entity where the operation happens.</param>
		public NamedPipeOperationEventArgs(NamedPipe lpHdlPipeEntity) : this()
		{
			// Runs after this(), so the given entity replaces the null set there.
			hdlNamedPipeEntity = lpHdlPipeEntity;
		}

		/// <summary>
		/// Initialize a new instance of NamedPipeOperationEventArgs class.
		/// </summary>
		/// <param name="lpHdlPipeEntity">The named pipeline entity where the operation happens.</param>
		/// <param name="lpHdlOpEventArgs">The operation event argument.</param>
		public NamedPipeOperationEventArgs(NamedPipe lpHdlPipeEntity, OperationEventArgs lpHdlOpEventArgs) : this(lpHdlPipeEntity)
		{
			// Runs after the entity is set through the chained constructor.
			hdlOpEventArgs = lpHdlOpEventArgs;
		}
		#endregion
	}

	/// <summary>
	/// Represents the argument class for the event that queue or send/recv data is aborted.
	/// </summary>
	public class OperationAbortedEventArgs : OperationEventArgs, IErrorInfo
	{
		private string strMsg = null;
		private Exception hdlEx = null;

		/// <summary>
		/// Explicit interface members forward to the public properties so both paths share the
		/// trimming rule.
		/// </summary>
		string IErrorInfo.Message
		{
			get { return Message; }
			set { Message = value; }
		}

		Exception IErrorInfo.Exception
		{
			get { return Exception; }
			set { Exception = value; }
		}

		/// <summary>
		/// Gets/Sets a descriptive message.
		/// </summary>
		public string Message
		{
			get { return strMsg; }
			// A null message is stored as an empty string and others are trimmed, so the getter
			// never returns null after assignment; e.g. " failed " becomes "failed".
			set { strMsg = (value == null) ? string.Empty : value.Trim(); }
		}

		/// <summary>
		/// Gets/Sets an object that describe the exception.
		/// </summary>
		public Exception Exception
		{
			get { return hdlEx; }
			set { hdlEx = value; }
		}

		/// <summary>
		/// Initializes a new instance of OperationAbortedEventArgs class.
		/// </summary>
		/// <param name="lpHdlDataStream">The data stream.</param>
		/// The other parameters will be set null and String.Empty.
		public OperationAbortedEventArgs(Stream lpHdlDataStream) : base(lpHdlDataStream)
		{
			// Starts with an empty message and no exception for callers that give no reason.
			strMsg = string.Empty;
			hdlEx = null;
		}

		/// <summary>
		/// Initializes a new instance of OperationAbortedEventArgs class.
		/// </summary>
		/// <param name="lpHdlDataStream">The data stream.</param>
		/// <param name="lpHdlEx">An exception that describes the reason.</param>
		/// <param name="lpStrMsg">A descriptive message.</param>
		public OperationAbortedEventArgs(Stream lpHdlDataStream, Exception lpHdlEx, string lpStrMsg)
			: this(lpHdlDataStream)
		{
			// Goes through the property so the message passed in is normalised the same way.
			this.Message = lpStrMsg;
			this.Exception = lpHdlEx;
		}
	}
}
