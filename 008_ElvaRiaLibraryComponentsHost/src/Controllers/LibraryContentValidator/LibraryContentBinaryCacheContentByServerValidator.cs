/*
 * Checks that a chapter's content exists both in the local cache synchronized from a given server
 * and on the binary server, and that ffprobe reports the same duration for both; if so, it records
 * a flag on the chapter. Validate raises Validating and returns the stored flag if the chapter
 * already has it. It returns None when local caching is disabled. It checks the server once per
 * instance and keeps that answer. The content checks then run in a fixed order: each failure is
 * reported to the deletion reporter with an unrecoverable status and thrown as
 * LibraryContentValidatorException, which Validate turns into a None result and a failed Validated
 * event. LocalCacheServerAddress must be set first, since every lookup uses it.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using System.Net;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Conversion;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator
{
    /// <summary>
    /// Determine whether the content exist in local cache with same checksum/duration and type, which is synchronized by a specific server
    /// 
    /// Validation Result:
    /// 1. Duration must be the same between the binary and local cache
    /// </summary>
    class LibraryContentBinaryCacheContentByServerValidator: IDisposable, IServiceProvider, ILibraryContentValidator
    {
        private bool disposed;
        /// <summary>
        /// Child container over the parent provider; unanswered lookups fall through to the parent,
        /// and Dispose releases only this container.
        /// </summary>
        private ServiceContainer services;
        // Local cache content synchronizing source server address
        // such as http://localhost
        private string localCacheServerAddress;
        /// <summary>
        /// Backing delegates for the explicit events, invoked only through OnValidating and
        /// OnValidated, which skip the call when no handler is attached.
        /// </summary>
        private EventHandler<LibraryContentValidatorEventArgs> validatingHandler;
        private EventHandler<LibraryContentValidatorEventArgs> validatedHandler;
        /// <summary>
        /// Null until the first Validate that gets past the enabled check. From then on it holds
        /// the server-check result for the life of this instance, so a failed check makes every
        /// later call return None without checking again.
        /// </summary>
        private bool? localCacheServerAvailable;
        // Express what status this validator is marking.
        private LibraryFileStatus savingStatus;


        /// <summary>
        /// Usage: using ( var validator = new LibraryContentBinaryCacheContentByServerValidator (parentServiceProvider)) {... }
        /// </summary>
        /// <param name="parentProvider"></param>
        public LibraryContentBinaryCacheContentByServerValidator(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // Fixed flag used for the database short-cut, the reporter calls and the saved result.
            this.savingStatus = LibraryFileStatus.BinaryCacheContentByServer;
        }

        ~LibraryContentBinaryCacheContentByServerValidator()
        {
            // The finalizer passes false, but the container is disposed either way.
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
                // Container errors are swallowed so the disposed flag is always set and repeated
                // calls do nothing.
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

        bool ILibraryContentValidator.IsValid(LibraryFileStatus fileStatus)
        {
            // True only when the whole BinaryCacheContentByServer flag is present; other bits are
            // ignored, and None fails.
            return this.IsFileStatusValid(fileStatus);
        }

        LibraryFileStatus ILibraryContentValidator.Validate(int chapterId)
        {
            this.OnValidating(new LibraryContentValidatorEventArgs()
            {
                ChapterId = chapterId,
                ExpectingLibraryFileStatus = this.savingStatus
            });

            // The chapter is read outside any try block, so reader failures reach the caller with
            // no Validated event.
            ILibraryDataReader libraryDataReader = this.GetService<ILibraryDataReader>();
            LibraryChapterData chapter = libraryDataReader.GetChapter(chapterId);

            //
            // Check saved file status in database
            //

            LibraryFileStatus savedFileStatus = this.GetSavedFileStatus(chapter);
            // A non-None value means an earlier run saved the flag, so no cache, server or ffprobe
            // work is done.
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

            // 
            // Check whether if local cache enabled
            //
            if (!LibraryContentValidatorUtil.IsLocalCacheEnabled())
            {
                // When local caching is disabled, validation ends with neither Valid nor Error set
                // on the event, and neither the database nor the reporter is touched.
                this.OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    ExpectingLibraryFileStatus = this.savingStatus
                });
                return LibraryFileStatus.None;
            }

            int recordId = chapter.ParentId;
            // The record is needed only for the reporter calls below.
            LibraryRecordData record = libraryDataReader.GetRecord(recordId);

            //
            // Check local cache availability
            //
            if (!this.localCacheServerAvailable.HasValue)
            {
                // Checked lazily and only once per instance, using the proxy from the service
                // container and the configured address.
                IWebProxy webProxy = this.GetService<IWebProxy>();
                string serverAddress = this.localCacheServerAddress;
                this.localCacheServerAvailable = LibraryContentValidatorUtil.IsLocalCacheServerUpToDate(
                    webProxy, serverAddress);
            }

            // When the server is unavailable, the failure goes to the deletion reporter and the
            // Validated event carries a new exception with the same message, but nothing is thrown
            // and nothing is saved.
            if (!this.localCacheServerAvailable.Value)
            {
                // error
                ILibraryContentDeletionReporter deletionReporter = this.GetService<ILibraryContentDeletionReporter>();
                ProcessStatus failureProcessStatus = ProcessStatus.AbortedUnrecoverableError;
                LibraryFileStatus savingLibraryFileStatus = this.savingStatus;
                string errorMessage = ErrorMessageText.ServerServiceNotAvailableForValidation;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(deletionReporter, record, chapter, savingLibraryFileStatus, failureProcessStatus, errorMessage);

                this.OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    Error = new Exception(errorMessage),
                    ExpectingLibraryFileStatus = this.savingStatus
                });

                return LibraryFileStatus.None;
            }

            LibraryFileStatus returnStatus = LibraryFileStatus.None;

            // Only LibraryContentValidatorException is caught. Any other exception from the
            // service lookups, cache or binary queries, or the database write reaches the caller
            // with no Validated event.
            try
            {
                returnStatus = this.ValidateBinaryCacheContentStatus(record, chapter);

                // By this point ValidateBinaryCacheContentStatus has already reported Completed,
                // so the reporter records success even if this write then throws.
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
            catch (LibraryContentValidatorException e)
            {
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

        public string LocalCacheServerAddress
        {
            get
            {
                return this.localCacheServerAddress;
            }
            set
            {
                // Null and empty are rejected; until the setter runs, the field stays null.
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("local cache server address cannot be empty.");
                }

                if (this.localCacheServerAddress != value)
                {
                    this.localCacheServerAddress = value.TrimEnd(Path.AltDirectorySeparatorChar);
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
            return ((fileStatus & LibraryFileStatus.BinaryCacheContentByServer) == LibraryFileStatus.BinaryCacheContentByServer);
        }

        private LibraryFileStatus GetSavedFileStatus(LibraryChapterData chapter)
        {
            LibraryFileStatus fileStatus = chapter.FileStatus;
            // Masks the stored flags with this validator's flag, giving either None or exactly
            // BinaryCacheContentByServer.
            return fileStatus & this.savingStatus;
        }

        private bool DoesLocalCacheExist(LibraryChapterData chapter)
        {
            // Services are fetched on every call. The chapter's id, checksum and extension are
            // passed along with the server address, and the lower-cache variant below takes the
            // same arguments.
            VideoFileInfoManager manager = this.GetService<VideoFileInfoManager>();
            RecordResolutionResolver resolver = this.GetService<RecordResolutionResolver>();
            string serverAddress = this.localCacheServerAddress;
            int id = chapter.Id;
            string hash = chapter.Checksum;
            string extension = chapter.FileExtension;
            bool exist = LibraryContentValidatorUtil.DoesDataExistInLocalCache(
                manager, resolver, serverAddress, id, hash, extension
            );
            return exist;
        }

        private bool DoesLowerLocalCacheExist(LibraryChapterData chapter)
        {
            // Consulted only after the main lookup fails, and only to choose the more specific
            // error message.
            VideoFileInfoManager manager = this.GetService<VideoFileInfoManager>();
            RecordResolutionResolver resolver = this.GetService<RecordResolutionResolver>();
            string serverAddress = this.localCacheServerAddress;
            int id = chapter.Id;
            string hash = chapter.Checksum;
            string extension = chapter.FileExtension;
            bool exist = LibraryContentValidatorUtil.DoesLowerDataExistInLocalCache(
                manager, resolver, serverAddress, id, hash, extension
            );
            return exist;
        }

        private bool DoesDataExistInBinary(LibraryChapterData chapter)
        {
            // Checks the binary side through the web proxy using only the id and extension; the
            // chapter checksum plays no part in this lookup.
            IWebProxy webProxy = this.GetService<IWebProxy>();
            string serverAddress = this.localCacheServerAddress;
            int id = chapter.Id;
            string extension = chapter.FileExtension;
            bool exist = LibraryContentValidatorUtil.DoesDataExistInBinary(
                webProxy, serverAddress, id, extension
            );
            return exist;
        }

        private ElvaRia.Upload.Components.Controller.FFProbe.FfProbeResult GetBinaryFfProbeResult(LibraryChapterData chapter)
        {
            // The caller treats a null result as a failure.
            IWebProxy webProxy = this.GetService<IWebProxy>();
            ElvaRia.Upload.Components.Controller.FFProbe.IFfProbeMediaReader ffProbeReader = this.GetService<ElvaRia.Upload.Components.Controller.FFProbe.IFfProbeMediaReader>();
            string serverAddress = this.localCacheServerAddress;
            int id = chapter.Id;
            string extension = chapter.FileExtension;
            var ffProbeResult = LibraryContentValidatorUtil.GetBinaryFfProbeResult(
                webProxy, ffProbeReader, serverAddress, id, extension
            );
            return ffProbeResult;
        }

        private LocationFfProbeResult GetLocalCacheFfProbeResult(LibraryChapterData chapter)
        {
            // Returns a wrapper whose result field holds the probe data; the caller treats a null
            // wrapper or a null result field as a failure.
            VideoFileInfoManager manager = this.GetService<VideoFileInfoManager>();
            RecordResolutionResolver resolver = this.GetService<RecordResolutionResolver>();
            ElvaRia.Upload.Components.Controller.FFProbe.IFfProbeMediaReader ffProbeReader = this.GetService<ElvaRia.Upload.Components.Controller.FFProbe.IFfProbeMediaReader>();
            string serverAddress = this.localCacheServerAddress;
            int id = chapter.Id;
            string hash = chapter.Checksum;
            string extension = chapter.FileExtension;
            var fileProbeResult = LibraryContentValidatorUtil.GetLocalCacheFfProbeResult(
                manager, resolver, ffProbeReader, serverAddress, id, hash, extension
            );
            return fileProbeResult;
        }

        /// <summary>
        /// 1. Duration must be the same between the binary and local cache
        /// </summary>
        /// <param name="record"></param>
        /// <param name="chapter"></param>
        /// <returns></returns>
        private LibraryFileStatus ValidateBinaryCacheContentStatus(LibraryRecordData record, LibraryChapterData chapter)
        {
            // The reporter is fetched once and shared by every success and failure report below.
            ILibraryContentDeletionReporter deletionReporter = this.GetService<ILibraryContentDeletionReporter>();

            // 1. check does local cache exist
            bool existsInLocalCache = this.DoesLocalCacheExist(chapter);
            if (!existsInLocalCache)
            {
                bool existsInLowerLocalCache = false;
                // Any exception from the lower lookup is swallowed and treated as not found, so it
                // only changes which message is chosen and never replaces the main failure.
                try
                {
                    existsInLowerLocalCache = this.DoesLowerLocalCacheExist(chapter);
                }
                catch
                {
                }

                var failureStatus = ProcessStatus.AbortedUnrecoverableError;
                var savingLibraryFileStatus = this.savingStatus;
                string errorMessage = null;
                // Found only in the lower cache gets its own message; not found anywhere gets the
                // generic one.
                if (existsInLowerLocalCache)
                {
                    errorMessage = ErrorMessageText.NotExistsInLowerResolutionLocalCache;
                }
                else
                {
                    errorMessage = ErrorMessageText.NotExistsInLocalCache;
                }

                // Reporting comes before the throw so the failure is recorded, since Validate only
                // turns the exception into an event.
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(deletionReporter, record, chapter, savingLibraryFileStatus, failureStatus, errorMessage);

                throw new LibraryContentValidatorException(errorMessage);
            }

            // 2. check Local Cache FfProbeResult availability
            LocationFfProbeResult localCacheFfProbeResult = this.GetLocalCacheFfProbeResult(chapter);
            // The local cache probe is checked before the binary existence check, so a cache file
            // that cannot be probed is reported even when the binary is also missing.
            if (localCacheFfProbeResult == null || localCacheFfProbeResult.result == null)
            {
                var failureStatus = ProcessStatus.AbortedUnrecoverableError;
                var savingLibraryFileStatus = this.savingStatus;
                string errorMessage = ErrorMessageText.FfProbeResultNotAvialableLocalCache;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(deletionReporter, record, chapter, savingLibraryFileStatus, failureStatus, errorMessage);
                throw new LibraryContentValidatorException(errorMessage);
            }

            // 3. check does binary exist
            var existsInBinary = this.DoesDataExistInBinary(chapter);
            // The binary's existence is checked before probing it, so a missing file gets its own
            // message instead of a probe failure.
            if (!existsInBinary)
            {
                var failureStatus = ProcessStatus.AbortedUnrecoverableError;
                var savingLibraryFileStatus = this.savingStatus;
                var errorMessage = ErrorMessageText.NotExistsInBinary;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(deletionReporter, record, chapter, savingLibraryFileStatus, failureStatus, errorMessage);
                throw new LibraryContentValidatorException(errorMessage);
            }

            //
            // 4. validate content result
            //
            ElvaRia.Upload.Components.Controller.FFProbe.FfProbeResult binaryFfProbeResult = this.GetBinaryFfProbeResult(chapter);
            if (binaryFfProbeResult == null)
            {
                var failureStatus = ProcessStatus.AbortedUnrecoverableError;
                var savingLibraryFileStatus = this.savingStatus;
                var errorMessage = ErrorMessageText.FfProbeResultNotAvialableBinary;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(deletionReporter, record, chapter, savingLibraryFileStatus, failureStatus, errorMessage);
                throw new LibraryContentValidatorException(errorMessage);
            }

            LibraryFileStatus resultLibraryFileStatus = LibraryFileStatus.None;
            var resultLocalCacheFfProbeResult = localCacheFfProbeResult.result;
            var resultBinaryFfProbeResult = binaryFfProbeResult;

            // Compares the two probe results through IsSameDuration; this is the only comparison
            // made between them here.
            if (LibraryContentValidatorUtil.IsSameDuration(resultLocalCacheFfProbeResult, resultBinaryFfProbeResult))
            {
                // ORing into None makes the result exactly BinaryCacheContentByServer.
                resultLibraryFileStatus |= LibraryFileStatus.BinaryCacheContentByServer;
                var progress = ProcessStatus.Completed;
                var savingLibraryFileStatus = this.savingStatus;
                string message = null;
                // Success is reported as Completed with a null message before the database write
                // in Validate.
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(deletionReporter, record, chapter, savingLibraryFileStatus, progress, message);
            }
            else
            {
                var failureStatus = ProcessStatus.AbortedUnrecoverableError;
                var savingLibraryFileStatus = this.savingStatus;
                var errorMessage = ErrorMessageText.DifferentDurationBinaryLocalCache;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(deletionReporter, record, chapter, savingLibraryFileStatus, failureStatus, errorMessage);
                throw new LibraryContentValidatorException(errorMessage);
            }

            // Only the matching-duration branch reaches here; every other path throws.
            return resultLibraryFileStatus;
        }

        private void SaveValidationResult(int chapterId, LibraryFileStatus fileStatus)
        {
            // None is never written, so a failed run leaves the stored status unchanged and the
            // chapter is checked again next time.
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
