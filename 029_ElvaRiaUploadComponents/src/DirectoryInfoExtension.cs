/*
 * Adds DirectoryInfo helpers for walking a folder tree and for converting a path to UNC form.
 * GetAllFiles lists files lazily through GetAllFilesInDirectory, and the regex overload filters
 * that same walk. When throwException is false, folders that cannot be listed are skipped.
 * GetUncPath relies on UncPathUtil to rewrite mapped-drive paths.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text.RegularExpressions;
using System.Management;

namespace ElvaRia.Upload.Components
{
    public static class DirectoryInfoExtension
    {
        /// <summary>
        /// Yields the files of this folder first, then recurses into each child folder depth-first.
        /// Because it is an iterator, nothing is read and no exception surfaces until the result is
        /// enumerated.
        /// </summary>
        public static IEnumerable<FileInfo> GetAllFiles(this DirectoryInfo dirInfo, string searchPattern = null, bool throwException = false)
        {
            var files = GetAllFilesInDirectory(dirInfo, searchPattern, throwException);
            foreach (var file in files)
            {
                yield return file;
            }

            // If listing child folders fails and throwException is false, childDirs stays null and
            // the whole subtree is skipped.
            DirectoryInfo[] childDirs = null;
            try
            {
                childDirs = dirInfo.GetDirectories();
            }
            catch (Exception ex)
            {
                if(throwException)
                {
                    throw ex;
                }
            }
            if (childDirs != null)
            {
                foreach (var childDir in childDirs)
                {
                    var subFiles = childDir.GetAllFiles(searchPattern, throwException);
                    foreach (var file in subFiles)
                    {
                        yield return file;
                    }
                }
            }
        }

        /// <summary>
        /// Walks every file with a null pattern and keeps those whose Name, not full path, matches
        /// the regex.
        /// </summary>
        public static IEnumerable<FileInfo> GetAllFiles(this DirectoryInfo dirInfo, Regex searchRegex, bool throwException = false)
        {
			string searchPattern = null;
            return dirInfo.GetAllFiles(searchPattern, throwException)
                    .Where((FileInfo f) => searchRegex.IsMatch(f.Name));
        }

        /// <summary>
        /// An existing UNC path is returned unchanged. For a mapped drive, the root is swapped for
        /// its UNC form: with "X:\" as root, "X:\data\a" keeps "data\a" after the share path. Any
        /// other local path gives null.
        /// </summary>
        public static string GetUncPath(this DirectoryInfo dirInfo)
        {
            var uri = new Uri(dirInfo.FullName);

            if (uri.IsUnc)
            {
                return dirInfo.FullName;
            }
            else
            {
                var driveRootPath = Path.GetPathRoot(dirInfo.FullName);
                if (UncPathUtil.IsMappedDrive(driveRootPath))
                {
                    return Path.Combine(UncPathUtil.GetUncPath(driveRootPath),
                        dirInfo.FullName.Substring(driveRootPath.Length));
                }
            }
            return null;
        }

        /// <summary>
        /// A null or empty pattern lists all files in this folder only. A failed listing yields
        /// nothing unless throwException is set.
        /// </summary>
        private static IEnumerable<FileInfo> GetAllFilesInDirectory(DirectoryInfo dirInfo, string searchPattern, bool throwException)
        {
            FileInfo[] files = null;
            try
            {
                if (String.IsNullOrEmpty(searchPattern))
                {
                    files = dirInfo.GetFiles();
                }
                else
                {
                    files = dirInfo.GetFiles(searchPattern);
                }
            }
            catch (Exception ex)
            {
                if (throwException)
                {
                    throw ex;
                }
            }

            if (files != null)
            {
                foreach (var file in files)
                {
                    yield return file;
                }
            }
        }
    }
}
