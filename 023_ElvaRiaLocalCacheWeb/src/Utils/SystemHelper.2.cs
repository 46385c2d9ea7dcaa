/*
 * Reads one directory from disk into a FolderRoot, with its parent, its subdirectories and whether
 * it contains files. A path that does not exist yields null.
 */
using System.IO;
using System.Linq;
using ElvaRia.LocalCache.Web.Models;

namespace ElvaRia.LocalCache.Web.Utils
{
    public static class SystemHelper
    {
        public static FolderRoot GetFolder(string path)
        {
            var folder = new DirectoryInfo(path);
            
            if(!folder.Exists)
                return null;

            var folderRoot = Create<FolderRoot>(folder);
            // Any stops at the first file, so a large folder is not listed in full.
            folderRoot.ContainsFiles = folder.EnumerateFiles().Any();

            // Parent is null at a file-system root, and the FolderRoot's Parent then stays null.
            if (folder.Parent != null)
            {
                folderRoot.Parent = Create<Folder>(folder.Parent);
            }

            // The exact comparison keeps only folders whose attributes are Directory alone, so any
            // extra flag such as Hidden excludes one. Select is lazy, so the Folder objects are
            // built when Children is enumerated.
            folderRoot.Children = folder.GetDirectories()
                .Where(d => d.Attributes == FileAttributes.Directory)
                .Select(Create<Folder>);

            return folderRoot;
        }

        private static T Create<T>(DirectoryInfo directoryInfo) where T : Folder, new()
        {
            // A null input gives null rather than throwing.
            if(directoryInfo == null)
                return null;

            var result = new T
            {
                Path = directoryInfo.FullName,
                Name = directoryInfo.Name
            };

            return result;
        }
    }
}
