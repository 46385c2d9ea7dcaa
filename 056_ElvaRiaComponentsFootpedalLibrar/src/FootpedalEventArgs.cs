/*
 * Carries a pedal's list index and the button whose press or release raised the event.
 */
using System;

namespace ElvaRia.Components.FootpedalLibrary {
	public class FootpedalEventArgs : EventArgs
	{
		public readonly int index;
		public readonly FootpedalButton button;

		public FootpedalEventArgs(int index, FootpedalButton button)
		{
			this.index  = index;
			this.button = button;
		}
	}
}
