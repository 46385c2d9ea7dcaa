using System;
using System.IO;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Components.Controller.Files
{
	/// <summary>
	/// File backup manager.
	/// </summary>
	public class FileBackupManager : IDisposable
	{
		const string BACKUP_FILE_EXTENSION = ".bak";
		/// <summary>
		/// Ends in a backslash because BackupFile appends the file name by plain string formatting.
		/// </summary>
		const string BACKUP_DIR_NAME = @"Backup\Video Files\";

		bool disposed;
		CvTempFileController hdlCtrlTempFile;

		/// <summary>
		/// Gets or sets the binary data dir path.
		/// </summary>
		/// <value>The binary data dir path.</value>
		public static string BinaryDataDirPath { get; set; }

		/// <summary>
		/// Runs once per process. If it throws, every later use of this type fails with
		/// TypeInitializationException.
		/// </summary>
		static FileBackupManager()
		{
			using (var hdlCvNetEx = new CvNetEx())
				BinaryDataDirPath = hdlCvNetEx.GetLibraryServerDataPath();
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ElvaRia.Upload.Components.Controller.Files.FileBackupManager"/> class.
		/// </summary>
		public FileBackupManager()
		{
			this.disposed = false;
			this.hdlCtrlTempFile = new CvTempFileController();
		}

		~FileBackupManager()
		{
			Dispose(false);
		}

		/// <Docs>
		/// True to release both managed and unmanaged resources; false to releases only unmanaged resources
		/// </Docs>
		/// <para> This method disposes the object, releasing the resources it holds.</para>
		/// <summary>
		/// Dispose the specified disposing.
		/// </summary>
		/// <param name="disposing">disposing.</param>
		protected virtual void Dispose(bool disposing)
		{
			if (this.disposed == false)
			{
				if (this.hdlCtrlTempFile != null)
					this.hdlCtrlTempFile.Dispose();

				this.disposed = true;
			}
		}

		/// <summary>
		/// This method disposes the object, releasing the resources it holds.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Finds the backup file path.
		/// </summary>
		/// <returns>The backup file path.</returns>
		/// <param name="identifier">Identifier.</param>
		public string FindBackupFilePath(string identifier)
		{
			string backupFilePath = null;

			var dirInfoBackupDir = new DirectoryInfo(Path.Combine(BinaryDataDirPath, BACKUP_DIR_NAME));
			if (dirInfoBackupDir.Exists)
			{
				// Matches any original extension, for example "42.mp4.bak". The first match is
				// used if several exist.
				var listFileInfoBackup = dirInfoBackupDir.GetFiles(string.Format("{0}.*{1}", identifier, BACKUP_FILE_EXTENSION));
				if (listFileInfoBackup.Length > 0)
					backupFilePath = listFileInfoBackup[0].FullName;
			}

			return backupFilePath;
		}

		/// <summary>
		/// Backups the file.
		/// </summary>
		/// <returns>The file.</returns>
		/// <param name="originalFilePath">Original file path.</param>
		/// <param name="identifier">Identifier.</param>
		/// <param name="sourceEncrypted">If set to <c>true</c> source encrypted.</param>
		public string BackupFile(string originalFilePath, string identifier, bool sourceEncrypted)
		{
			var backupDirPath = System.IO.Path.Combine(BinaryDataDirPath, BACKUP_DIR_NAME);
			// For example, identifier "42" and "clip.mp4" give "<data>\Backup\Video
			// Files\42.mp4.bak".
			var backupFilePath = string.Format("{0}{1}{2}{3}", backupDirPath, identifier, Path.GetExtension(originalFilePath), BACKUP_FILE_EXTENSION);

			// Do not backup file if an existing backup is found
			if (!File.Exists(backupFilePath))
			{
				CvFileController.CreateDirectoryIfNotExists(backupDirPath);
				File.Copy(originalFilePath, backupFilePath);
				// Backups are always stored encrypted, so only a plain source is encrypted here.
				if (!sourceEncrypted)
					using (var hdlCvCrypto = new CvCrypto())
						hdlCvCrypto.EncryptFile(backupFilePath);
			}

			return backupFilePath;
		}

		/// <summary>
		/// Resotres the file.
		/// </summary>
		/// <returns>The file.</returns>
		/// <param name="identifier">Identifier.</param>
		/// <param name="restoredFileEncrypted">If set to <c>true</c> restored file encrypted.</param>
		public string ResotreFile(string identifier, bool restoredFileEncrypted)
		{
			var backupFilePath = FindBackupFilePath(identifier);
			if (!String.IsNullOrEmpty(backupFilePath))
			{					
				// For example, "42.mp4.bak" becomes "42.mp4", so the temp file keeps the ".mp4"
				// extension.
				var originalFileName = Path.GetFileName(backupFilePath).Replace(BACKUP_FILE_EXTENSION, "");
				var originalFilePath = this.hdlCtrlTempFile.GetTempFile(Path.GetExtension(originalFileName), true);
				File.Copy(backupFilePath, originalFilePath);
				// Only the restored copy is decrypted; the backup stays encrypted.
				if (!restoredFileEncrypted)
					using (var hdlCvCrypto = new CvCrypto())
						hdlCvCrypto.DecryptFile(originalFilePath);
				return originalFilePath;
			}
			// Null means no backup exists for the identifier.
			return null;
		}
	}
}
