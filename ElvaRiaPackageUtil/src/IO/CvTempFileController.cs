using System;
using System.Collections.Generic;
using System.IO;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// A temp folder of its own: hands out unique file paths in it, deletes the files marked
    /// auto-delete and the folder it created on Dispose.
    /// </summary>
    public class CvTempFileController : IDisposable
    {
        private const string DEFAULT_SUB_DIR = @"ElvaRia\Temp\";

        private readonly string strTempPath;
        private readonly bool blCreatedDir;
        private readonly List<string> lstAutoDelete = new List<string>();
        private bool blDisposed;

        /// <summary>
        /// A fresh folder under %TEMP%\ElvaRia\Temp\.
        /// </summary>
        public CvTempFileController()
            : this(Path.GetTempPath(), DEFAULT_SUB_DIR + Guid.NewGuid().ToString("N"))
        {
        }

        /// <summary>
        /// A folder relative to the temp path.
        /// </summary>
        public CvTempFileController(string subDir)
            : this(Path.GetTempPath(), subDir)
        {
        }

        public CvTempFileController(string baseDir, string subDir)
        {
            // Callers give Windows sub-folders ("ElvaRia\\Temp"); the paths are also handed to ffmpeg, which
            // MONO_IOMAP does not reach, so they use this system's separator.
            string path = Path.Combine(baseDir ?? Path.GetTempPath(), (subDir ?? string.Empty).Replace('\\', Path.DirectorySeparatorChar));
            if (!path.EndsWith("\\") && !path.EndsWith("/"))
                path += Path.DirectorySeparatorChar;
            this.strTempPath = path;
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
                this.blCreatedDir = true;
            }
        }

        public string TempPath
        {
            get { return this.strTempPath; }
        }

        public string GetTempFile()
        {
            return GetTempFile(".tmp", true);
        }

        /// <summary>
        /// A new unique path in TempPath with the given extension (with or without the dot).
        /// </summary>
        public string GetTempFile(string extension, bool moveToRecycleWhenReturn)
        {
            extension = extension ?? string.Empty;
            if (extension.Length > 0 && !extension.StartsWith("."))
                extension = "." + extension;
            CreateDirectoryIfNotExists(this.strTempPath);
            string path = this.strTempPath + Guid.NewGuid().ToString("N") + extension;
            if (moveToRecycleWhenReturn)
                AddToAutoDeleteList(path);
            return path;
        }

        public void AddToAutoDeleteList(string path)
        {
            lock (this.lstAutoDelete)
                this.lstAutoDelete.Add(path);
        }

        /// <summary>
        /// Deletes the files on the auto-delete list.
        /// </summary>
        public void ClearTempFiles()
        {
            lock (this.lstAutoDelete)
            {
                foreach (string path in this.lstAutoDelete)
                    DeleteFile(path);
                this.lstAutoDelete.Clear();
            }
        }

        public void Dispose()
        {
            if (this.blDisposed)
                return;
            this.blDisposed = true;
            ClearTempFiles();
            if (this.blCreatedDir)
            {
                try { Directory.Delete(this.strTempPath, true); }
                catch (Exception) { }
            }
        }

        public static void CreateDirectoryIfNotExists(string dir)
        {
            if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir))
                Directory.CreateDirectory(dir);
        }

        public static void DeleteFile(string path)
        {
            try
            {
                if (!string.IsNullOrEmpty(path) && File.Exists(path))
                {
                    File.SetAttributes(path, FileAttributes.Normal);
                    File.Delete(path);
                }
            }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }
        }
    }

    /// <summary>
    /// Copies a file, creating the destination folder.
    /// </summary>
    public class CvFileCopier : IDisposable
    {
        public CvFileCopier()
        {
        }

        public void CopyFile(string source, string dest, bool overwrite)
        {
            CvTempFileController.CreateDirectoryIfNotExists(Path.GetDirectoryName(dest));
            File.Copy(source, dest, overwrite);
        }

        public void Dispose()
        {
        }
    }

    public static class CvContentConverter
    {
        public static string ConvertFileToBase64String(string path)
        {
            return Convert.ToBase64String(File.ReadAllBytes(path));
        }
    }
}
