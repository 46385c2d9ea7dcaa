using System;
using System.IO;
using System.Threading;
using ElvaRiaPackageUtil.Log;
using Microsoft.Win32.SafeHandles;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Components.IPC
{
	internal class NamedPipeWriter : NamedPipeIoWrapper
	{
        internal event EventHandler WriteAborted;
		internal event EventHandler WriteCompleted;

		#region " Constructors"

		/// <summary>
		/// Constructor. Create a class for writing to an instance of the Named Pipe that is connected to or will be connected to a specified local or remote server.
		/// </summary>
		internal NamedPipeWriter(NamedPipe lpHdlDesPipe) : base(lpHdlDesPipe)
		{
		}
		#endregion " Constructors"

		#region " Override Protected and Private Member Methods"

		protected override void Dispose(bool disposing)
		{
			if (blDisposed == false) {
				EndWrite();
			}
			base.Dispose(disposing);
		}
		#endregion " Override Protected and Private Member Methods"

		#region " NamedPipeWriter Member Methods"

		public void BeginWrite(Stream lpHdlSrcStream, int intSrcOffSet, SeekOrigin intSrcSeekOrigin, long lngDesMaxWriteLength)
		{
			IoState ioState = null;
			try
			{
				// Cancellation is checked before argument checks, so a cancelled pipe reports
				// cancellation even for a null stream.
				if ((hdlTargetPipe.Status & PipeStatus.Canceled) > 0) {
					throw new Exception(System.String.Format(@"Writing is cancelled. Pipe: {0}", hdlTargetPipe.PipeName));
				}

				if (lpHdlSrcStream == null) {
					throw new ArgumentNullException(System.String.Format(@"No source stream is provided. Pipe: {0}", hdlTargetPipe.PipeName));
				}

				if ((hdlTargetPipe.Status & PipeStatus.Created) == 0) {
					throw new Exception(System.String.Format(@"Pipe hasn't been created. Pipe: {0}", hdlTargetPipe.PipeName));
				}

				ioState = new IoState();
				ioState.SourceStream = lpHdlSrcStream;

				//If the destination stream is provided already, use it to write sourc stream.
				//Otherwise, get it from the target NamePipe.
                if (GetWriteDestinationStream() == null) {
					// isAsync true matches the overlapped flag the server pipe was created with;
					// the 4096 buffer matches the pipe buffers.
					ioState.DestinationStream = new FileStream(hdlTargetPipe.PipeHandle, FileAccess.Write, CvConstants.PIPE_DATA_BUFFER_SIZE, true);
				}
				else {
					ioState.DestinationStream = GetWriteDestinationStream();
				}

				// These early returns raise WriteAborted, so the caller learns of the failure
				// through the event rather than an exception.
				if (ioState.SourceStream.CanRead == false) {
					OnWriteAborted(new OperationAbortedEventArgs(ioState.SourceStream, null, "Source stream is not readable"));
				    return;
				}

				if (ioState.DestinationStream.CanWrite == false) {
					OnWriteAborted(new OperationAbortedEventArgs(ioState.SourceStream, null, "Destination stream is not writable"));
					return;
				}

				//Seek to the position which has been specified
				if (ioState.SourceStream.CanSeek) {
					ioState.SourceStream.Seek(intSrcOffSet, intSrcSeekOrigin);
				}
				else {
					CvLogger.RecordMessage(null, string.Format(@"Source stream is not seekable. Pipe: {0}", hdlTargetPipe.PipeName), "{176056E0-3BED-4978-8376-D3D05F52F773}");
				}

				//Save the maximum bytes to transfer
				ioState.MaximumByteTransferred = lngDesMaxWriteLength;

				//Begin to write data to target stream
				if (WriteDataToStream(ioState) == 0) {
					OnWriteCompleted(new OperationEventArgs(lpHdlSrcStream));
				}
			}
			catch (ThreadAbortException ex) {
				OnWriteAborted(new OperationAbortedEventArgs(lpHdlSrcStream, ex, "Start writing was cancelled"));
				throw ex;
			}
			catch (Exception ex) {
				CvLogger.RecordMessage(ex, null, "{761A156D-D2FD-4733-A5F0-688C040D30AB}");
				OnWriteAborted(new OperationAbortedEventArgs(lpHdlSrcStream, ex, "Cannot start writing."));
			}
		}

		private void WriteCallback(IAsyncResult hdlAsyncResult)
		{
			IoState ioState = null;
			try
			{
				VerifyAsyncResult(hdlAsyncResult);
				ioState = (IoState)hdlAsyncResult.AsyncState;

				// A disposed state means the writer was torn down while the write was pending;
				// EndWrite is not called on the destination stream.
				if (ioState.Disposed == true) {
					//Cancelled.
					OnWriteAborted(new OperationAbortedEventArgs(GetWriteSourceStream(), null, "Write operation has been cancelled."));
					return;
				}

				//Finish written
				ioState.DestinationStream.EndWrite(hdlAsyncResult);

				//Compare the total byte transferred and source stream length
				ioState.TotalByteTransferred += ioState.LastByteTransferring;
				// Length is read only for a seekable source; a non-seekable one continues
				// until a zero-byte read.
				if (ioState.SourceStream.CanSeek && ioState.TotalByteTransferred == ioState.SourceStream.Length) {
					OnWriteCompleted(new OperationEventArgs(ioState.SourceStream));
				}
				else if ((ioState.TotalByteTransferred >= ioState.MaximumByteTransferred) & (ioState.MaximumByteTransferred > 0)) {
					OnWriteCompleted(new OperationEventArgs(ioState.SourceStream));
				}
				//Check if cancelled
				else if ((hdlTargetPipe.Status & PipeStatus.Canceled) > 0) {
					OnWriteAborted(new OperationAbortedEventArgs(ioState.SourceStream, null, "Write operation has been cancelled."));
				}
				else if ((hdlTargetPipe.Status & PipeStatus.InProgress) > 0) {
					// A zero-byte read here means the source hit end before its reported length or
					// the limit, which is treated as completion.
					if (WriteDataToStream(ioState) == 0) {
						OnWriteCompleted(new OperationEventArgs(ioState.SourceStream));
					}
				}
				else {
					OnWriteAborted(new OperationAbortedEventArgs(ioState.SourceStream, null, "No write operation flag is detected."));
				}
			}
			catch (ThreadAbortException ex) {
				OnWriteAborted(new OperationAbortedEventArgs(GetWriteSourceStream(), ex, "Writing operation was cancelled"));
				throw ex;
			}
			catch (Exception ex) {
				CvLogger.RecordMessage(ex, null, "{6CF10301-88C1-4a89-AB07-00F6A63EB4FF}");
				OnWriteAborted(new OperationAbortedEventArgs(GetWriteSourceStream(), ex, "Error in writing operation callback."));
			}
		}

		private int WriteDataToStream(IoState lpHdlIoState)
		{
			try
			{
				//If the maximum to write is not limited, read until the end of source stream
				if (lpHdlIoState.MaximumByteTransferred <= 0) {
					lpHdlIoState.LastByteTransferring = lpHdlIoState.SourceStream.Read(lpHdlIoState.DataBuffer, 0, lpHdlIoState.DataBuffer.Length);
				}
				//If the maximum to write is specified, read until the size is over source stream
				else if (lpHdlIoState.TotalByteTransferred < lpHdlIoState.MaximumByteTransferred) {
					//IF(Maximum Length to write - already written) > buffer , thread buffer first
					if (((lpHdlIoState.MaximumByteTransferred - lpHdlIoState.TotalByteTransferred) >= lpHdlIoState.DataBuffer.Length)) {
						lpHdlIoState.LastByteTransferring = lpHdlIoState.SourceStream.Read(lpHdlIoState.DataBuffer, 0, lpHdlIoState.DataBuffer.Length);
					}
					//If (Maximum Length you want to transfered - already written) < buffer , thread requirement length first
					else {
						lpHdlIoState.LastByteTransferring = lpHdlIoState.SourceStream.Read(lpHdlIoState.DataBuffer, 0, (int)(lpHdlIoState.MaximumByteTransferred - lpHdlIoState.TotalByteTransferred));
					}
				}
				//If the total transefered write size is over the maximum size, set the last trasfered size to zero
				else if (lpHdlIoState.TotalByteTransferred >= lpHdlIoState.MaximumByteTransferred) {
					lpHdlIoState.LastByteTransferring = 0;
				}

				int intWriteSize = lpHdlIoState.LastByteTransferring;
				if (lpHdlIoState.LastByteTransferring > 0) {
					//Continue to write
					hdlAsyncResult = lpHdlIoState.DestinationStream.BeginWrite(lpHdlIoState.DataBuffer, 0, lpHdlIoState.LastByteTransferring, WriteCallback, lpHdlIoState);
				}
				return intWriteSize;
			}
			catch (ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				CvLogger.RecordMessage(ex, null, "{C07977C5-5302-4a0b-BB70-6E7D42479002}");
				// Errors are logged and rethrown so the caller's handler raises WriteAborted.
				throw ex;
			}
		}

		/// <summary>
		/// If an IO is processing, wait for FINISH EVENT OF COMPLETE signal and callback, otherwise return.
		/// </summary>
		public void EndWrite()
		{
			try
			{
				//If Operation is cancelling, or in progress, wait for response.
				if ((hdlTargetPipe.Status & (PipeStatus.InProgress | PipeStatus.Canceling)) > 0) {
					if (hdlAsyncResult != null) {
						hdlComplete.WaitOne(WAIT_TIMEOUT, false);
					}
				}
			}
			catch (ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				CvLogger.RecordMessage(ex, null, "{58B55DEF-B30C-4915-87C7-7D5CA6C7B739}");
			}
		}

		/// <summary>
		/// Raises WriteAborted.
		/// </summary>
		/// <param name="e"></param>
		protected virtual void OnWriteAborted(OperationAbortedEventArgs e)
		{
			if (this.WriteAborted != null) {
				WriteAborted(this, e);
			}

			try {
				// Setting the completion signal after the event releases any EndWrite waiter;
				// errors are ignored because the handle may already be disposed.
				hdlComplete.Set();
			}
			catch (Exception) {
			}
		}

		/// <summary>
		/// Raises WriteCompleted.
		/// </summary>
		/// <param name="e"></param>
		protected virtual void OnWriteCompleted(OperationEventArgs e)
		{
			if (this.WriteCompleted != null) {
				WriteCompleted(this, e);
			}

			try {
				hdlComplete.Set();
			}
			catch (Exception) {
			}
		}

		internal Stream SourceStream {
			get {
				return GetWriteSourceStream();
			}
		}

		private Stream GetWriteSourceStream()
		{
			try {
				// The state type is checked before the cast, so an unrelated AsyncState yields
				// null instead of an exception.
				if ((hdlAsyncResult != null) && (hdlAsyncResult.AsyncState != null) && (typeof(IoState).IsAssignableFrom(hdlAsyncResult.AsyncState.GetType()))) {
					return ((IoState)hdlAsyncResult.AsyncState).SourceStream;
				}
				else {
					return null;
				}
			}
			catch (ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				CvLogger.RecordMessage(ex, null, "{1C9CD3DF-EBB0-422a-8197-1C92E31F1EC4}");
				return null;
			}
		}

		internal override Stream PipeStream {
			get {
				return GetWriteDestinationStream();
			}
		}

		private Stream GetWriteDestinationStream()
		{
			try {
				if ((hdlAsyncResult != null) && (hdlAsyncResult.AsyncState != null) && (typeof(IoState).IsAssignableFrom(hdlAsyncResult.AsyncState.GetType()))) {
					return ((IoState)hdlAsyncResult.AsyncState).DestinationStream;
				}
				else {
					return null;
				}
			}
			catch (ThreadAbortException ex) {
				throw ex;
			}
			catch (Exception ex) {
				CvLogger.RecordMessage(ex, null, "{ED2E5D0D-D268-4725-B894-88F6A7DF0556}");
				return null;
			}
		}
		#endregion " NamedPipeWriter Member Methods"
	}
}
