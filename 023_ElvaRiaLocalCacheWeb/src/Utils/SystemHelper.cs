/*
 * Reads a directory into a FolderRoot with its parent, a list of child folders and whether it
 * directly contains files. It returns null for a path that does not exist.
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
            DirectoryInfo directoryInfo = new DirectoryInfo(path);
            
            if (!directoryInfo.Exists)
                return null;

            FolderRoot folder = FolderFromDir<FolderRoot>(directoryInfo);
            folder.ContainsFiles = directoryInfo.EnumerateFiles().Any();
            
            if (directoryInfo.Parent != null)
            {
                folder.Parent = FolderFromDir<Folder>(directoryInfo.Parent);
            }

            // The child query is deferred, so the disk is read again each time Children is
            // enumerated. Only folders whose attributes equal exactly Directory pass, so hidden,
            // system or read-only folders drop out.
            folder.Children = directoryInfo.GetDirectories()
                .Where(d => d.Attributes == FileAttributes.Directory)
                .Select(FolderFromDir<Folder>);
            
            return folder;
        }

        internal static T FolderFromDir<T>(DirectoryInfo directoryInfo)
            where T : Folder, new()
        {
            if (directoryInfo == null)
                return null;

            T f = new T();
            f.Path = directoryInfo.FullName;
            f.Name = directoryInfo.Name;

            return f;
        }
    }
}
