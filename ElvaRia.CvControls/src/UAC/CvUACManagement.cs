using System;
using System.Security.Principal;

namespace ElvaRia.CvControls.UAC
{
	/// <summary>
	/// Tells whether the process runs with administrator rights (on Unix: as root).
	/// </summary>
	public static class CvUACManagement
	{
		public static bool IsUserAnAdmin
		{
			get
			{
				if (Environment.OSVersion.Platform == PlatformID.Unix || Environment.OSVersion.Platform == PlatformID.MacOSX)
					return Environment.UserName == "root";
				using (WindowsIdentity identity = WindowsIdentity.GetCurrent())
					return new WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator);
			}
		}
	}
}
