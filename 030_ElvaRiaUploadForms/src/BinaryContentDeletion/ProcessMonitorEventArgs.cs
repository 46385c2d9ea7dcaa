/*
 * Event data that carries one LibraryContentDeletionState value as State.
 */
using System;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	internal class ProcessMonitorEventArgs : EventArgs
	{
		public LibraryContentDeletionState State { get; set; }
	}
}
