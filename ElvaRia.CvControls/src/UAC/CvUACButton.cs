using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ElvaRia.CvControls.UAC
{
	/// <summary>
	/// A button for an action that needs administrator rights. On Windows, when the process is not
	/// elevated, a system-style button shows the elevation shield; elsewhere it is a plain button.
	/// </summary>
	public class CvUACButton : Button
	{
		private const int BCM_SETSHIELD = 0x160C;

		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

		protected override void OnHandleCreated(EventArgs e)
		{
			base.OnHandleCreated(e);
			if (Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6
				&& FlatStyle == FlatStyle.System && !CvUACManagement.IsUserAnAdmin)
				SendMessage(Handle, BCM_SETSHIELD, IntPtr.Zero, new IntPtr(1));
		}
	}
}
