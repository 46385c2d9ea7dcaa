/*
 * Creates the local-library asset manager with the given parent service provider, sets its
 * BinaryDirPath to the given folder, and returns it through the IMediaStoreAssetManager interface.
 */
using System;
using ElvaRia.MediaStore.Components.Controllers;

namespace ElvaRia.MediaStore.Components
{
	public static class MediaStoreAssetManagerFactory
	{
		#region Methods
		public static IMediaStoreAssetManager CreateManager(
			IServiceProvider parentProvider, string binaryDirPath)
		{
			var manager = new LocalLibraryMediaStoreAssetManager(parentProvider)
			{
				BinaryDirPath = binaryDirPath,
			};
			return manager;
		}
		#endregion
	}
}
