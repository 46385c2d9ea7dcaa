/*
 * Checks that a chapter's file on the binary server and its copy in the configured backup
 * directory match, and records the result as a flag on the chapter's file status. Validate raises
 * Validating first. It returns early when the chapter's stored status already has this validator's
 * flag. Otherwise it finds both files as Files\<Id><Extension>, compares their lengths and then
 * their checksums, and writes the flag to the database if they match. Any failure during that
 * comparison becomes a None result plus a Validated event carrying the exception. BinaryDirPath
 * must be set before Validate runs, and services come from a container built on the parent
 * provider.
 */
using System;
using System.IO;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator
{
    /// <summary>
    /// Determine whether the content exist in binary server backup dir
    /// 
    /// This validator check whether the backup file and the binary file have the same size and checksum
    /// 
    /// at File System in Files\[Id][Extension] under the backup directory and LibraryContentBinaryBackupValidator.BinaryDirPath
    /// 
    /// </summary>
    class LibraryContentBinaryBackupValidator: IDisposable, IServiceProvider, ILibraryContentValidator
    {
        /// <summary>
        /// Set once the container has been disposed, so later Dispose calls, including the one from
        /// the finalizer, do nothing.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Child container over the parent provider: lookups it cannot answer fall through to the
        /// parent. It is the only resource that Dispose releases.
        /// </summary>
        private System.ComponentModel.Design.ServiceContainer services;
        // Binary server directory path which contains Files sub-dir
        private string binaryDirPath;
        /// <summary>
        /// Backing delegates for the explicitly implemented Validating and Validated events. They
        /// are raised only through OnValidating and OnValidated, which skip the call when no
        /// handler is attached.
        /// </summary>
        private EventHandler<LibraryContentValidatorEventArgs> validatingHandler;
        private EventHandler<LibraryContentValidatorEventArgs> validatedHandler;
        // Express what status this validator is marking.
        private LibraryFileStatus savingStatus;

        /// <summary>
        /// Usage: using ( var validator = new LibraryContentBinaryBackupValidator (parentServiceProvider)) {... }
        /// </summary>
        /// <param name="parentProvider"></param>
        public LibraryContentBinaryBackupValidator(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // Fixed flag used for the database short-cut, the saved result and the status masking.
            this.savingStatus = LibraryFileStatus.BinaryBackupContent;
        }

        ~LibraryContentBinaryBackupValidator()
        {
            // The finalizer passes false, but Dispose(bool) disposes the container either way.
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Errors from the container are swallowed so that disposal always finishes and
                // marks the object disposed.
                try
                {
                    this.services.Dispose();
                }
                catch { }
                this.disposed = true;
            }
        }

        // IServiceProvider

        object IServiceProvider.GetService(System.Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        // ILibraryContentValidator

        event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validating
        {
            add
            {
                this.validatingHandler += value;
            }
            remove
            {
                this.validatingHandler -= value;
            }
        }

        event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validated
        {
            add
            {
                this.validatedHandler += value;
            }
            remove
            {
                this.validatedHandler -= value;
            }
        }

        /// <summary>
        /// True only when the whole BinaryBackupContent flag is present, so other bits are ignored.
        /// For example, BinaryBackupContent combined with another flag passes, while None fails.
        /// </summary>
        bool ILibraryContentValidator.IsValid(LibraryFileStatus fileStatus)
        {
            return this.IsFileStatusValid(fileStatus);
        }

        LibraryFileStatus ILibraryContentValidator.Validate(int chapterId)
        {
            this.OnValidating(new LibraryContentValidatorEventArgs()
            {
                ChapterId = chapterId,
                ExpectingLibraryFileStatus = this.savingStatus
            });

            // The chapter and record are read outside the try block, so data-reader failures reach
            // the caller with no Validated event.
            ILibraryDataReader libraryDataReader = this.GetService<ILibraryDataReader>();
            LibraryChapterData chapter = libraryDataReader.GetChapter(chapterId);

            //
            // Check saved file status in database
            //

            LibraryFileStatus savedFileStatus = this.GetSavedFileStatus(chapter);
            // A non-None value means an earlier run already saved the flag. The files are not
            // checked again, and the masked flag itself is returned.
            if (savedFileStatus != LibraryFileStatus.None)
            {
                this.OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    ExpectingLibraryFileStatus = this.savingStatus,
                    Valid = true,
                    ValidatedByDatabaseStatus = true
                });
                return savedFileStatus;
            }

            int recordId = chapter.ParentId;
            LibraryRecordData record = libraryDataReader.GetRecord(recordId);

            LibraryFileStatus returnStatus = LibraryFileStatus.None;

            // Exceptions from the configuration lookup, file resolution, size or checksum
            // comparison, or database write are all caught below, so the caller gets None instead
            // of an exception.
            try
            {
                returnStatus = this.ValidateBinaryBackupStatus(record, chapter);

                // The flag is saved before Validated is raised, so handlers that see success can
                // count on it already being written.
                this.SaveValidationResult(chapterId, returnStatus);
                // update event handler progress
                this.OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    ExpectingLibraryFileStatus = this.savingStatus,
                    Progress = 100.0,
                    Valid = true
                });
            }
            catch (Exception e)
            {
                returnStatus = LibraryFileStatus.None;
                // any validator's failure means the content file is not valid
                // quit and report the result immediately 
                this.OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    Error = e,
                    ExpectingLibraryFileStatus = this.savingStatus,
                    Valid = false
                });
            }

            return returnStatus;
        }

        public string BinaryDirPath
        {
            get
            {
                return this.binaryDirPath;
            }
            set
            {
                // Null and empty are rejected, so a path that has been set is never empty. Until
                // the setter runs, the field stays null.
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Binary directory path cannot be empty.");
                }

                if (this.binaryDirPath != value)
                {
                    // Trailing separators are reduced to exactly one, e.g. on Windows D:\bin\\
                    // becomes D:\bin\. The inequality check compares against the stored, already
                    // normalized value.
                    this.binaryDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }


        private void OnValidating(LibraryContentValidatorEventArgs e)
        {
            if (this.validatingHandler != null)
            {
                this.validatingHandler(this, e);
            }
        }

        private void OnValidated(LibraryContentValidatorEventArgs e)
        {
            if (this.validatedHandler != null)
            {
                this.validatedHandler(this, e);
            }
        }

        private bool IsFileStatusValid(LibraryFileStatus fileStatus)
        {
            return ((fileStatus & LibraryFileStatus.BinaryBackupContent) == LibraryFileStatus.BinaryBackupContent);
        }

        private LibraryFileStatus GetSavedFileStatus(LibraryChapterData chapter)
        {
            LibraryFileStatus fileStatus = chapter.FileStatus;
            // Masks the stored flags with this validator's flag, so the result is either None or
            // exactly BinaryBackupContent.
            return fileStatus & this.savingStatus;
        }

        private BackupConfiguration GetBackupConfiguration()
        {
            IBackupManager backupManager = this.GetService<IBackupManager>();
            BackupConfiguration configuration = backupManager.GetConfiguration();

            string backupDirPath = configuration.TargetDirPath;
            // No target directory Configured
            if (string.IsNullOrEmpty(backupDirPath))
            {
                // Both directory checks throw DirectoryNotFoundException, which Validate catches
                // and reports as an invalid result.
                throw new DirectoryNotFoundException(ErrorMessageText.BackupDirectoryEmpty);
            }
            if (!Directory.Exists(backupDirPath))
            {
                throw new DirectoryNotFoundException(string.Format(ErrorMessageText.BackupDirectoryNotFound, backupDirPath));
            }

            return configuration;
        }

        /// <summary>
        /// Builds &lt;backupDir&gt;\Files\&lt;Id&gt;&lt;Extension&gt;; for example, Id 42 with
        /// extension .zip gives &lt;backupDir&gt;\Files\42.zip. The file must exist and be
        /// non-empty, and its full path is returned.
        /// </summary>
        private string GetBackupFilePath(string backupDirPath, LibraryChapterData chapter)
        {
            // "\Files\"
            string backupFileExist = System.IO.Path.Combine(backupDirPath, @"Files\");
            // xxx.zip
            string backupFileName = string.Format("{0}{1}", chapter.Id, chapter.FileExtension);
            string filePath = System.IO.Path.Combine(backupFileExist, backupFileName);

            FileInfo fi = new FileInfo(filePath);
            if (!fi.Exists)
            {
                throw new FileNotFoundException(string.Format(ErrorMessageText.BackupFileNotFound, filePath), filePath);
            }
            // A zero-length file is also reported as not found, so an empty copy never reaches the
            // size comparison.
            if (fi.Length <= 0)
            {
                throw new FileNotFoundException(string.Format(ErrorMessageText.BackupFileEmpty, filePath), filePath);
            }

            return fi.FullName;
        }

        /// <summary>
        /// Same layout and checks as the backup path, applied to BinaryDirPath. The trailing
        /// separator added by the setter leaves the combined path unchanged.
        /// </summary>
        private string GetBinaryFilePath(string binaryDirPath, LibraryChapterData chapter)
        {
            // binary\ + targetFileArea(Files) + fileName
            string binaryFileExist = System.IO.Path.Combine(binaryDirPath, @"Files\");
            // xxx.zip
            string binaryFileName = string.Format("{0}{1}", chapter.Id, chapter.FileExtension);
            string filePath = System.IO.Path.Combine(binaryFileExist, binaryFileName);

            FileInfo fi = new FileInfo(filePath);
            if (!fi.Exists)
            {
                throw new FileNotFoundException(string.Format(ErrorMessageText.BinaryFileNotFound, filePath), filePath);
            }
            if (fi.Length <= 0)
            {
                throw new FileNotFoundException(string.Format(ErrorMessageText.BinaryFileEmpty, filePath), filePath);
            }

            return fi.FullName;
        }

        /// <summary>
        /// Runs before the checksum so that files of different lengths fail without hashing either
        /// one. The message names only the binary file.
        /// </summary>
        private void ValidateBinaryFileSize(string backupFilePath, string binaryFilePath)
        {
            FileInfo backupFile = new FileInfo(backupFilePath);
            FileInfo binaryFile = new FileInfo(binaryFilePath);

            if (backupFile.Length != binaryFile.Length)
            {
                string name = binaryFile.Name;
                string errorMessage = string.Format(ErrorMessageText.BackupBinaryFileSizeNotMactches, name);
                throw new Exception(errorMessage);
            }
        }

        /// <summary>
        /// We compare MD5 checksum of the files
        /// </summary>
        /// <param name="backupFilePath"></param>
        /// <param name="binaryFilePath"></param>
        private void ValidateFileChecksum(string backupFilePath, string binaryFilePath)
        {
            // Hashes each file in full with one calculator instance, which the using block
            // disposes, and requires the two results to be equal.
            using (ElvaRiaPackageUtil.CvCalculator localCVCalc = new ElvaRiaPackageUtil.CvCalculator())
            {
                var guidFromBackupFilePath = localCVCalc.MD5CalcFileToGuid(backupFilePath);
                var guidfromBinaryFilePath = localCVCalc.MD5CalcFileToGuid(binaryFilePath);

                if (guidFromBackupFilePath != guidfromBinaryFilePath)
                {
                    string fileName = Path.GetFileName(binaryFilePath);
                    string errorMessage = string.Format(ErrorMessageText.BackupBinaryFileChecksumNotMatches, fileName);
                    throw new Exception(errorMessage);
                }
            }
        }

        /// <summary>
        /// Validate Result:
        /// Size and checksum must be the same between the backup file and the binary file
        /// </summary>
        /// <param name="record"></param>
        /// <param name="chapter"></param>
        /// <returns></returns>
        private LibraryFileStatus ValidateBinaryBackupStatus(LibraryRecordData record, LibraryChapterData chapter)
        {
            // The order decides which error is reported: a missing backup directory or backup file
            // is reported before anything about the binary file.
            BackupConfiguration configuration = this.GetBackupConfiguration();
            string backupDirPath = configuration.TargetDirPath;
            string backupFilePath = this.GetBackupFilePath(backupDirPath, chapter);
           
            string binaryDirPath = this.binaryDirPath;
            string binaryFilePath = this.GetBinaryFilePath(binaryDirPath, chapter);
            this.ValidateBinaryFileSize(backupFilePath, binaryFilePath);
            this.ValidateFileChecksum(backupFilePath, binaryFilePath);

            // Reached only when every check passed. Each failure throws instead of returning None.
            return LibraryFileStatus.BinaryBackupContent;
        }

        private void SaveValidationResult(int chapterId, LibraryFileStatus fileStatus)
        {
            // None is never written, so a failed validation leaves the stored status unchanged and
            // the next Validate checks the files again.
            if (fileStatus == LibraryFileStatus.None)
            {
                return;
            }

            ILibraryDataWriter libraryDataWriter = this.GetService<ILibraryDataWriter>();
            // save to database
            libraryDataWriter.AddChapterFileStatus(chapterId, fileStatus);
        }
    }
}
