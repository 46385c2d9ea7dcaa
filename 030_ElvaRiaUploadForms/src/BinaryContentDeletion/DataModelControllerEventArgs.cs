/*
 * Event data carrying a record id, an all-records flag, and an optional error.
 */
using System;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	internal class DataModelControllerEventArgs : EventArgs
	{
		public bool IncludingAllRecords { get; set; }
		public int RecordId { get; set; }
		public Exception Error { get; set; }
	}
}
