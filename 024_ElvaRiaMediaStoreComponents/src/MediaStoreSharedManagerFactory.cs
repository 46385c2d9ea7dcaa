/*
 * Creates the local-library share manager and sets BinaryDirPath at construction, because every
 * cache and working path it uses is combined from that folder; callers see it only through
 * IMediaStoreSharedManager.
 */
using System;
using ElvaRia.MediaStore.Components.Controllers;


namespace ElvaRia.MediaStore.Components
{
	public static class MediaStoreSharedManagerFactory
	{
		#region Methods
		
		public static IMediaStoreSharedManager CreateManager(
			IServiceProvider parentProvider, string binaryDirPath)
		{
			var manager = new LocalLibraryMediaStoreShareManager(parentProvider)
			{
				BinaryDirPath = binaryDirPath
			};
			return manager;
		}
		#endregion
	}
}
