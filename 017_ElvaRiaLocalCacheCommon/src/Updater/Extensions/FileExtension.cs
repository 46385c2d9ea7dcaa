/*
 * Renames a file inside its own directory, deleting any existing file with the new name first so
 * the move does not collide.
 */
using System.IO;

namespace ElvaRia.LocalCache.Common.Updater.Extensions
{
    public static class FileExtension
    {
        public static void Rename(this FileInfo fileInfo, string newName)
        {
            var newPath = fileInfo.Directory.FullName + @"\" + newName;

            if (File.Exists(newPath))
            {
                File.Delete(newPath);
            }

            fileInfo.MoveTo(newPath);
        }
    }
}
