using System.IO;

namespace ElvaRia.LocalCache.Common.Updater.Extensions
{
    public static class DirectoryExtension
    {
        /// <summary>
        /// Deletes every file and subfolder, keeping the folder itself.
        /// </summary>
        public static void Empty(this DirectoryInfo directory)
        {
            foreach (var file in directory.GetFiles())
                file.Delete();
            foreach (var subDirectory in directory.GetDirectories())
                subDirectory.Delete(true);
        }
    }
}
