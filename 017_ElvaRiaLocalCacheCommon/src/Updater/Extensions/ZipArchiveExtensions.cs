using System;
using System.IO;
using System.IO.Compression;
using System.Linq;

namespace ElvaRia.LocalCache.Common.Updater.Extensions
{
    public static class ZipArchiveExtensions
    {
        /// <summary>
        /// Extracts the archive while refusing any entry whose resolved path falls outside the
        /// destination.
        /// </summary>
        public static void ExtractToDirectory(
            this ZipArchive archive,
            string destFolderName,
            string archiveFileName,
            bool keepFolderStructure = true)
        {
            // When every entry starts with archiveFileName, that leading folder plus one separator
            // is stripped. For example, "pkg/bin/a.dll" becomes "bin/a.dll". An empty archive also
            // counts as true.
            var noArchiveFilename = archive.Entries.All(e => e.FullName.StartsWith(archiveFileName));

            var destinationRoot = Path.GetFullPath(string.IsNullOrEmpty(destFolderName)
                ? Directory.GetCurrentDirectory()
                : destFolderName);
            var destinationPrefix = destinationRoot.EndsWith(Path.DirectorySeparatorChar.ToString())
                ? destinationRoot
                : destinationRoot + Path.DirectorySeparatorChar;

            foreach (var entry in archive.Entries)
            {
                // Without folder structure, entries are flattened by file name, so equal names in
                // different folders overwrite each other.
                var target = Path.Combine(destFolderName, entry.Name);
                
                // file structure keeping is wanted
                if (keepFolderStructure)
                {
                    var fullname = entry.FullName;
                    if (noArchiveFilename)
                    {
                        fullname = entry.FullName.Substring(archiveFileName.Length + 1);
                    }
                    target = Path.Combine(destFolderName, fullname);
                }

                // The target is resolved to a full path and checked against the destination root. Entries containing
                // ".." that climb out are rejected before any directory or file is written.
                var fullTarget = Path.GetFullPath(target);
                if (!fullTarget.StartsWith(destinationPrefix, StringComparison.Ordinal) &&
                    !string.Equals(fullTarget, destinationRoot, StringComparison.Ordinal))
                {
                    throw new IOException($"Archive entry '{entry.FullName}' is outside of the destination folder.");
                }

                var directory = Path.GetDirectoryName(fullTarget);
                
                // Ensure the directory exists
                if (!Directory.Exists(directory))
                {
                    Directory.CreateDirectory(directory);
                }
                
                // The file name will be blank if we are unzipping a folder only (i.e. no file extraction)
                if (!string.IsNullOrWhiteSpace(entry.Name))
                {
                    // Extract the file and replace
                    entry.ExtractToFile(target, true);
                }
            }
        }
    }
}
