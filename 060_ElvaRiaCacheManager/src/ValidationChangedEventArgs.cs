/*
 * Holds a license validity flag, license name, license key and password, each defaulting to false
 * or an empty string.
 */
using System.Windows.Forms;
using ElvaRiaPackageUtil.Log;
using System.Web;
using ElvaRia.Upload.Components;

namespace ElvaRia.Cache.Manager
{
	public class ValidationChangedEventArgs
	{
		public bool ValidLicense = false;
		public string LicenseName = string.Empty;
		public string LicenseKey = string.Empty;
		public string Password = string.Empty;
	}
}
