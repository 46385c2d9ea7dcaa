using System;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	/// <summary>
	/// Outcome of a file deletion task as the views test it, as flags (Failed | Cancelled).
	/// </summary>
	[Flags]
	internal enum FileTaskStatus
	{
		None = 0,
		Successful = 1,
		Failed = 2,
		Cancelled = 4,
	}
}
