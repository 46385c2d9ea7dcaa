/*
 * Implements IDisplayer by writing through the Message setter, which only writes when the value
 * differs from the last one. Each write takes a per-instance token via ThreadSafeAccessor, runs
 * the size check, then appends. The file's length is only read on every 100th write counted by
 * this instance, and each rotation also trims the older backups.
 */
using ElvaRia.Upload.Components.Data;
using System;
using System.Collections.Concurrent;
using System.ComponentModel.Design;
using System.IO;
using ElvaRia.Upload.Components;
using System.Reflection;
using System.Linq;

namespace ElvaRia.Library.Components.Host.Controllers
{
    /// <summary>
    /// Appends each new Message as a line to Logs\ElvaRia.Library.Components.Host\&lt;entry
    /// assembly name&gt;.txt under the entry directory. The file is rotated into timestamped
    /// backups once it grows past MAX_FILE_SIZE.
    /// </summary>
    class TextDisplayer : IDisposable, IServiceProvider, IDisplayer
    {
        private const string DIR_NAME = "Logs" + "\\ElvaRia.Library.Components.Host" + @"\";
        /// <summary>
        /// Size is checked when the write count is a multiple of this, that is at counts 0, 100,
        /// 200 and so on.
        /// </summary>
        private const int FILE_SIZE_CHECK_FREQUENCE = 100;
        /// <summary>
        /// 16 MiB (16,777,216 bytes); a file of exactly this size is not rotated.
        /// </summary>
        private const long MAX_FILE_SIZE = 16777216L;
        /// <summary>
        /// Backups beyond this count are deleted, oldest last-write time first.
        /// </summary>
        private const int MAX_NUMBER_OF_BACKUP = 6;

        #region Fields

        private string message;
        private bool disposed = false;
        private ServiceContainer services;

        private int fileAccessToken;
        private int fileAccessTimeout;
        private string filePath;
        private long fileAccessCount;

        #endregion

        #region IDisplayer Members

        string IDisplayer.Message
        {
            get
            {
                return this.message;
            }
            set
            {
                // Setting the same text twice in a row writes only one line. The field is updated
                // before the write, so if the write throws, the value still counts as shown.
                if (this.message != value)
                {
                    this.message = value;

                    ThreadSafeAccessor.AcquireAccess(ref this.fileAccessToken, this.fileAccessTimeout);
                    try
                    {
                        // The path is read once so that the size check and the append use the same
                        // file.
                        string localPath = this.filePath;
                        // Rotation runs first, so the message that triggers it starts the new
                        // file.
                        this.MoveFileIfTooLarge(localPath);
                        this.SaveMessage(localPath, value);
                    }
                    finally
                    {
                        ThreadSafeAccessor.ReturnAccess(ref this.fileAccessToken);
                    }
                }
            }
        }

        #endregion IDisplayer Members

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }
                this.disposed = true;
            }
        }

        #endregion IDisposable Members

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region Constructor and finalizer

        public TextDisplayer(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.fileAccessToken = 0;
            // Passed to ThreadSafeAccessor as the wait limit when taking the file token.
            this.fileAccessTimeout = 30000;
            this.InitializeFilePath();
        }

        ~TextDisplayer()
        {
            this.Dispose(false);
        }

        #endregion Constructor and finalizer

        #region Private methods

        private void InitializeFilePath()
        {
            string entryDirPath = FilePathFinder.GetEntryDirPath();
            // DIR_NAME is relative, so logs go under the entry directory; a failure to create it
            // makes the constructor throw.
            string logDirPath = Path.Combine(entryDirPath, DIR_NAME);
            if (!Directory.Exists(logDirPath))
            {
                Directory.CreateDirectory(logDirPath);
            }

            string fileName = this.GetFileName();
            this.filePath = Path.Combine(logDirPath, fileName);
            // Starting at 0 means the first message triggers a size check.
            this.fileAccessCount = 0;
        }

        private string GetFileName()
        {
            // Falls back to the executing assembly when GetEntryAssembly returns null.
            Assembly assembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
            string path = assembly.Location;
            string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(path);

            string fileName = fileNameWithoutExtension + ".txt";

            return fileName;
        }

        private void DeleteOldBackupFiles(string backupDirPath, string fileNamePrefix)
        {
            DirectoryInfo directory = new DirectoryInfo(backupDirPath);
            // Matches the names MoveFileToBackup produces: the prefix, a space, then the
            // timestamp.
            FileInfo[] fileInfos = directory.GetFiles(string.Format("{0} *.txt", fileNamePrefix));

            if (fileInfos.Length > MAX_NUMBER_OF_BACKUP)
            {
                // For example, 8 matching files give n = 2, so the two oldest by LastWriteTimeUtc
                // are deleted.
                int n = fileInfos.Length - MAX_NUMBER_OF_BACKUP;

                var query = fileInfos.OrderBy(fi => fi.LastWriteTimeUtc).Take(n);
                foreach (FileInfo fileInfo in query)
                {
                    if (fileInfo.Exists)
                    {
                        fileInfo.Delete();
                    }
                }
            }
        }

        private void MoveFileToBackup(string filePath)
        {
            string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(filePath);
            string dirPath = Path.GetDirectoryName(filePath);

            // The timestamp is local time to the second. A second rotation within the same second
            // replaces the earlier backup, because File.Move fails when the target exists.
            string newFileName = string.Format("{0} {1}.txt", fileNameWithoutExtension, DateTime.Now.ToString("yyyyMMddHHmmss"));
            string newFilePath = Path.Combine(dirPath, newFileName);

            if (File.Exists(newFilePath)) {
                File.Delete(newFilePath);
            }
            File.Move(filePath, newFilePath);

            this.DeleteOldBackupFiles(dirPath, fileNameWithoutExtension);
        }

        private void MoveFileIfTooLarge(string filePath)
        {
            if (this.fileAccessCount % FILE_SIZE_CHECK_FREQUENCE != 0L)
            {
                return;
            }
            FileInfo fileInfo = new FileInfo(filePath);
			if (!fileInfo.Exists)
			{
				return;
			}
			long length = fileInfo.Length;
			if (length <= MAX_FILE_SIZE)
			{
				return;
			}
			try
			{
				this.MoveFileToBackup(filePath);
			}
			catch
			{
			}
			// If the move failed, the oversized file is deleted so logging starts over instead of
			// growing further; exceptions from both steps are ignored.
			try
			{
				if (File.Exists(filePath))
				{
					File.Delete(filePath);
				}
			}
			catch
			{
			}
        }

        private void SaveMessage(string filePath, string content)
        {
            // append the output to the file
            using (StreamWriter sw = File.AppendText(filePath))
            {
                sw.WriteLine(content);
            }
            // Counted only after a successful write; this count drives the size-check frequency.
            this.fileAccessCount += 1L;
        }

        #endregion Private methods
    }
}
