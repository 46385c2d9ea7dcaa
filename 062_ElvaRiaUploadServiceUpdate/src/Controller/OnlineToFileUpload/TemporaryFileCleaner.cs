using System.IO;

using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload
{
	/// <summary>
	/// Deletes the temporary download folder of the home service
	/// </summary>
	class TemporaryFileCleaner : IServiceUpdater
	{
		#region IServiceUpdater Members

		/// <summary>
		/// Removes the temp folder under the user temp path; any failure is swallowed so the rest
		/// of the update still runs.
		/// </summary>
		public void Update()
		{
			try
			{
				//find the temporary files path that was set for Home Service software
				string tempPath = string.Format(@"{0}ElvaRia\", Path.GetTempPath());
				// The path ends with a separator because it is built by string concatenation
				// rather than Path.Combine.
				string sharedDownloadDir = string.Format(@"{0}ElvaRia Home Service\", tempPath);

				CvFileController.DeleteDirectoryIfExists(sharedDownloadDir);
			}
			catch
			{
				//don't throw the exception,cause this action needn't prompt exception information to user 
			}
		}

		#endregion
	}
}
