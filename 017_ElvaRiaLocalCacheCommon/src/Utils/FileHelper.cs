/*
 * File-system helpers: multi-mask file listing, parallel deletion of files or subdirectories, a
 * lock probe, relative path building, and hashing a file through an IHashGenerator. Each delete
 * method returns quietly when its directory is missing and tries every item in parallel. Failures
 * are collected and thrown together as one AggregateException once all attempts finish, so one
 * undeletable item does not stop the rest.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Hashing;
using JetBrains.Annotations;

namespace ElvaRia.LocalCache.Common.Utils
{
    public static class FileHelper
    {
        public static IEnumerable<string> GetFiles(string path, string searchPattern, SearchOption searchOption)
        {
            var files = new List<string>();
            // Each mask is searched separately and the results are concatenated, so "*.exe|*.dll"
            // runs two searches, and a file matching two masks is listed twice.
            foreach (var masks in searchPattern.Split('|'))
            {
                files.AddRange(Directory.GetFiles(path, masks, searchOption));
            }

            return files;
        }

        public static void DeleteFiles(string directoryPath, bool recursively = false)
        {
            // The assert is checked only in debug builds. In release a null path reaches
            // Directory.Exists, which returns false, so the method returns.
            Debug.Assert(directoryPath != null, nameof(directoryPath) + " != null");

            if (!Directory.Exists(directoryPath))
            {
                return;
            }

            var exceptions = new ConcurrentQueue<Exception>();

            // Without recursively, only files directly inside the directory are deleted and
            // subdirectories stay.
            Parallel.ForEach(recursively ? Directory.GetFiles(directoryPath, "*", SearchOption.AllDirectories) : Directory.GetFiles(directoryPath), f =>
            {
                try
                {
                    File.Delete(f);
                }
                catch (Exception ex)
                {
                    exceptions.Enqueue(ex);
                }
            });

            if (exceptions.Count > 0)
            {
                throw new AggregateException(exceptions);
            }
        }

        public static void DeleteFiles(DirectoryInfo directoryInfo, bool recursively = false)
        {
            if (!directoryInfo.Exists)
            {
                return;
            }

            var exceptions = new ConcurrentQueue<Exception>();

            Parallel.ForEach(recursively ? directoryInfo.GetFiles("*", SearchOption.AllDirectories) : directoryInfo.GetFiles(), f =>
            {
                try
                {
                    f.Delete();
                }
                catch (Exception ex)
                {
                    exceptions.Enqueue(ex);
                }
            });

            if (exceptions.Count > 0)
            {
                throw new AggregateException(exceptions);
            }
        }

        public static void DeleteDirectories(DirectoryInfo directoryInfo)
        {
            if (!directoryInfo.Exists)
            {
                return;
            }

            var exceptions = new ConcurrentQueue<Exception>();

            // Deletes each immediate subdirectory with its contents; files directly in
            // directoryInfo and the directory itself remain.
            Parallel.ForEach(directoryInfo.GetDirectories(), d =>
            {
                try
                {
                    d.Delete(true);
                }
                catch (Exception ex)
                {
                    exceptions.Enqueue(ex);
                }
            });

            if (exceptions.Count > 0)
            {
                throw new AggregateException(exceptions);
            }
        }

        public static bool IsFileLocked(FileInfo file)
        {
            try
            {
                // A missing file is reported as not locked. Only an IOException counts as locked,
                // so other exceptions such as UnauthorizedAccessException reach the caller.
                if (file.Exists)
                {
                    // Opening for read and write with FileShare.None fails while any other handle
                    // is open, and the empty block closes the stream at once.
                    using (var stream = file.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }
                }
            }
            catch (IOException)
            {
                //the file is unavailable because it is:
                //still being written to
                //or being processed by another thread
                //or does not exist (has already been processed)
                return true;
            }

            //file is not locked
            return false;
        }

        public static string GetRelativePath(string fullPath, string basePath)
        {
            // The trailing backslash makes Uri treat the base as a directory. Without it, the last
            // folder would be dropped from the base when the relative path is made.
            if (!basePath.EndsWith(@"\"))
            {
                basePath += @"\";
            }

            var baseUri = new Uri(basePath);
            var fullPathUri = new Uri(fullPath);

            // For example, base C:\cache and full path C:\cache\a b\f.txt give "a%20b/f.txt",
            // which is unescaped and re-slashed to a b\f.txt.
            return Uri.UnescapeDataString(baseUri.MakeRelativeUri(fullPathUri).ToString()).Replace("/", @"\");
        }

        [NotNull]
        public static string HashFile(IHashGenerator hashGenerator, [NotNull]string filePath)
        {
            if (string.IsNullOrWhiteSpace(filePath))
            {
                throw new ArgumentNullException(nameof(filePath));
            }

            if (!File.Exists(filePath))
            {
                throw new FileNotFoundException(filePath);
            }

            // FileShare.ReadWrite lets the hash be read while other handles are writing to the
            // file.
            using (var s = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                return hashGenerator.Hash(s);
            }
        }
    }
}
