/*
 * Checks a library chapter by comparing the copy held on a local cache server with the copy held
 * in Azure, and records a passing result in the chapter's file status. Validate reads the chapter
 * and its parent record, then returns early if the saved status already carries the validator's
 * flag. Otherwise it tests once whether the cache server is usable and keeps that answer. It then
 * confirms the data exists and can be probed on both sides, with a fallback lookup on the Azure
 * side, and compares durations. Helpers come from a ServiceContainer chained to the parent
 * provider, and Validating and Validated events report each run.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using System.Net;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Controller.FFProbe;
using ElvaRia.Library.Api.Client;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator
{
    /// <summary>
    /// The ILibraryContentValidator and IServiceProvider members are implemented explicitly, so
    /// callers must reach them through those interface types. LocalCacheServerAddress must be set
    /// before Validate runs, because the cache server checks read it.
    /// </summary>
    internal class LibraryContentAzureBinaryContentByServerValidator : IDisposable, IServiceProvider, ILibraryContentValidator
    {
        /// <summary>
        /// Set once cleanup has run, so later Dispose calls or the finalizer do nothing.
        /// </summary>
        bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The container is disposed whether this is called from Dispose or from the finalizer, and
        /// any exception it throws is swallowed so cleanup cannot fail.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
              
                try
                {
                    services.Dispose();
                }
                catch
                {
                    // Ignore all disposing exception.
                }

                disposed = true;
            }
        }

        /// <summary>
        /// Created in the constructor with the parent provider as its parent, so services not
        /// registered here are looked up in the parent.
        /// </summary>
        ServiceContainer services;

        /// <summary>
        /// Returns null once no container exists; otherwise the container answers, falling back to
        /// its parent.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #region ILibraryContentValidator Members

        /// <summary>
        /// Backing delegate for the explicit Validating event, raised through OnValidating before
        /// any data is read.
        /// </summary>
        event EventHandler<LibraryContentValidatorEventArgs> validatingHandler;
        event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validating
        {
            add { validatingHandler += value; }
            remove { validatingHandler -= value; }
        }
        
        /// <summary>
        /// Backing delegate for the explicit Validated event, raised through OnValidated on every
        /// path that leaves Validate normally.
        /// </summary>
        event EventHandler<LibraryContentValidatorEventArgs> validatedHandler;
        event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validated
        {
            add { validatedHandler += value; }
            remove { validatedHandler -= value; }
        }
        
        /// <summary>
        /// Only the validator's own flag is tested; no stored data or network is consulted.
        /// </summary>
        bool ILibraryContentValidator.IsValid(LibraryFileStatus fileStatus)
        {
            return IsFileStatusValid(fileStatus);
        }

        private string localCacheServerAddress;
        
        /// <summary>
        /// Used as the base address for the availability check and for fetching and probing the
        /// cache copy.
        /// </summary>
        public string LocalCacheServerAddress
        {
            get { return localCacheServerAddress; }
            set
            {
                // Null or empty values throw ArgumentException, so the field keeps its previous
                // value.
                if (string.IsNullOrEmpty(value)){
                    throw new ArgumentException("local cache server address cannot be empty.");
                }
                if (localCacheServerAddress != value)
                {
                    // TrimEnd removes every trailing '/', so "abc//" is stored as "abc". The
                    // inequality test compares the untrimmed input, so setting "abc/" again
                    // re-stores "abc" with no effect.
                    localCacheServerAddress = value.TrimEnd(Path.AltDirectorySeparatorChar);
                }
            }
        }

        public LibraryContentAzureBinaryContentByServerValidator(IServiceProvider parentProvider)
        {
           

            services = new ServiceContainer(parentProvider);
            // This single flag is what the validator checks, reads back from saved status, and
            // writes on success.
            savingStatus = LibraryFileStatus.ValidatedByBinaryContentFromServer;
        }
        
        ~LibraryContentAzureBinaryContentByServerValidator()
        {
            Dispose(false);
        }

        private void OnValidating(LibraryContentValidatorEventArgs e)
        {
            if (validatingHandler != null)
            {
                validatingHandler(this, e);
            }
        }

        private void OnValidated(LibraryContentValidatorEventArgs e)
        {
            if (validatedHandler != null)
            {
                validatedHandler(this, e);
            }
        }

        /// <summary>
        /// Null means the cache server has not been checked yet. After the first Validate call the
        /// answer is kept for the life of the instance, so a false result makes every later call
        /// fail without checking again.
        /// </summary>
        private bool? localCacheServerAvailable;

        private bool IsFileStatusValid(LibraryFileStatus fileStatus)
        {
            
            // This is a bitwise test, so a status that combines this flag with others still counts
            // as valid.
            if ((fileStatus & LibraryFileStatus.ValidatedByBinaryContentFromServer) == LibraryFileStatus.ValidatedByBinaryContentFromServer)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns the validator's flag on success or on an already-saved result, and None when the
        /// cache server is unavailable or a LibraryContentValidatorException is caught. Other
        /// exceptions propagate, and no Validated event is raised for them.
        /// </summary>
        LibraryFileStatus ILibraryContentValidator.Validate(int chapterId)
        {
            OnValidating(new LibraryContentValidatorEventArgs() { 
                ChapterId = chapterId, 
                ExpectingLibraryFileStatus = savingStatus });

            var libraryReader = services.GetService<ILibraryDataReader>();
            
            var chapter = libraryReader.GetChapter(chapterId);
            var recordId = chapter.ParentId;
            var record = libraryReader.GetRecord(recordId);
           
            // A non-None value means an earlier run already stored the flag. The call then
            // succeeds with ValidatedByDatabaseStatus set, and no network checks run.
            var fileStatus = GetSavedFileStatus(chapter);
            if (fileStatus != LibraryFileStatus.None)
            {
                OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    ExpectingLibraryFileStatus = savingStatus,
                    Valid = true,
                    ValidatedByDatabaseStatus = true
                });
                return fileStatus;
            }


            // The check runs lazily, on the first call that was not settled by saved status.
            if (!localCacheServerAvailable.HasValue)
            {
                var proxy = services.GetService<IWebProxy>();
                localCacheServerAvailable = LibraryContentValidatorUtil.IsLocalCacheServerUpToDate(proxy, localCacheServerAddress);
            }

            // When the cache server is unavailable, the failure is reported and signalled through
            // the event's Error, and None is returned without throwing.
            if (!localCacheServerAvailable.Value)
            {
                var reporter = services.GetService<ILibraryContentDeletionReporter>();                
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, savingStatus, 
                    ProcessStatus.IgrFileStatusCheckCachserverFail4096, 
                    ErrorMessageText.ServerServiceNotAvailableForValidation);

                OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    Error = new Exception( ErrorMessageText.ServerServiceNotAvailableForValidation),
                    ExpectingLibraryFileStatus = savingStatus
                });
                return LibraryFileStatus.None;
            }

            // Stays None if validation throws, so the failure path returns None and nothing is
            // saved.
            var returnFileStatus = LibraryFileStatus.None;
            try
            {
                returnFileStatus = ValidateAzureBinaryContentStatus(record, chapter);
                // Saving happens before the Validated event, so handlers see the status already
                // written.
                SaveValidationResult(chapterId, returnFileStatus);
                OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    ExpectingLibraryFileStatus = savingStatus,
                    Progress = 100.00,
                    Valid = true /* If return success that mean everything passed*/
                });
            }
            catch (LibraryContentValidatorException vex)
            {
                OnValidated(new LibraryContentValidatorEventArgs()
                {
                    ChapterId = chapterId,
                    Error = vex,
                    ExpectingLibraryFileStatus = savingStatus,
                    Valid = false
                });
            }
            return returnFileStatus;
        }

        /// <summary>
        /// Masking with savingStatus yields either None or exactly the validator's flag; other bits
        /// in the chapter's status are ignored.
        /// </summary>
        private LibraryFileStatus GetSavedFileStatus(LibraryChapterData chapter)
        {
            var currentFileStatus  = chapter.FileStatus;
            return (currentFileStatus & this.savingStatus);
        }

        /// <summary>
        /// The video's height is looked up by the chapter's checksum, then the resolver maps height
        /// and file extension to the highest-quality location. For example, the height of a
        /// 1080-line video chooses among locations for that format.
        /// </summary>
        private DataLocations GetChapterLocation(LibraryChapterData chapter)
        {
            var checksum = chapter.Checksum;
            var format = chapter.FileExtension;
            var videoFileInfoManager = services.GetService<VideoFileInfoManager>();            
            var videoFileInfo = videoFileInfoManager.GetVideoFileInfo(checksum);
            int height = videoFileInfo.Height;
            var resolver = services.GetService<RecordResolutionResolver>();

            return resolver.GetHighestQualityLocation(height, format);
        }

        /// <summary>
        /// Passes the chapter id and extension to the util, together with the configured cache
        /// server address and the proxy from the container.
        /// </summary>
        private bool DoesDataExistInBinary(LibraryChapterData chapter)
        {
            var proxy = services.GetService<IWebProxy>();
            var localServerUrl = localCacheServerAddress;
            var chapterId = chapter.Id;
            var extension = chapter.FileExtension;

            return LibraryContentValidatorUtil.DoesDataExistInBinary(proxy, localServerUrl, chapterId, extension);
        }

        /// <summary>
        /// Returns null when no probe result is available; the caller treats null as a failure.
        /// </summary>
        private FfProbeResult GetBinaryFfProbeResult(LibraryChapterData chapter)
        {
            var proxy = services.GetService<IWebProxy>();
            var ffProbeReader = services.GetService<IFfProbeMediaReader>();
            var localServerUrl = localCacheServerAddress;
            var chapterId = chapter.Id;
            var extension = chapter.FileExtension;

            return LibraryContentValidatorUtil.GetBinaryFfProbeResult(proxy, ffProbeReader, localServerUrl, chapterId, extension);
        }

        /// <summary>
        /// Checks a single, already-resolved location.
        /// </summary>
        private bool DoesDataExistInAzure(LibraryRecordData record, LibraryChapterData chapter, DataLocations location)
        {
            var proxy = services.GetService<IWebProxy>();
            var cvhUser = services.GetService<CvHomeUser>();
            var cvhAdmin = services.GetService<CvHomeAdmin>();
            var eduApiClient = services.GetService<IWebplayerApiClient>();
            var chapterId = chapter.Id;
            var checksum = chapter.Checksum;
            var trackingCode = record.TrackingCode;

            return LibraryContentValidatorUtil.DoesDataExistInAzure(eduApiClient, proxy, cvhUser, cvhAdmin, chapterId, location, checksum, trackingCode);
        }

        /// <summary>
        /// Fallback overload: hands the video-info manager and resolver to the util so it can
        /// determine the location itself, rather than checking only the one chosen here.
        /// </summary>
        private bool DoesDataExistInAzure(LibraryRecordData record, LibraryChapterData chapter)
        {
            var videoFileInfoManager = services.GetService<VideoFileInfoManager>();
            var resolver = services.GetService<RecordResolutionResolver>();
            var proxy = services.GetService<IWebProxy>();
            var cvhUser = services.GetService<CvHomeUser>();
            var cvhAdmin = services.GetService<CvHomeAdmin>();
            var eduApiClient = services.GetService<IWebplayerApiClient>();
            var chapterId = chapter.Id;
            var checksum = chapter.Checksum;
            var extension = chapter.FileExtension;
            var trackingCode = record.TrackingCode;

            return LibraryContentValidatorUtil.DoesDataExistInAzure(eduApiClient, videoFileInfoManager, resolver, proxy, cvhUser, cvhAdmin, chapterId, checksum, extension, trackingCode);
        }

        /// <summary>
        /// Probes the Azure copy at the given location. Callers treat a null result, or a null
        /// result member, as unavailable.
        /// </summary>
        private LocationFfProbeResult GetAzureFfProbeResult(LibraryRecordData record, LibraryChapterData chapter, DataLocations location)
        {
            var videoFileInfoManager = services.GetService<VideoFileInfoManager>();
            var resolver = services.GetService<RecordResolutionResolver>();
            var proxy = services.GetService<IWebProxy>();
            var ffProbeReader = services.GetService<IFfProbeMediaReader>();
            var cvhUser = services.GetService<CvHomeUser>();
            var cvhAdmin = services.GetService<CvHomeAdmin>();
            var eduApiClient = services.GetService<IWebplayerApiClient>();
            var chapterId = chapter.Id;
            var checksum = chapter.Checksum;
            var trackingCode = record.TrackingCode;

            return LibraryContentValidatorUtil.GetAzureFfProbeResult(eduApiClient, proxy, ffProbeReader, cvhUser, cvhAdmin, chapterId, location, checksum, trackingCode);
            
        }

        /// <summary>
        /// Fallback overload that lets the util resolve the location from the chapter's checksum
        /// and extension.
        /// </summary>
        private LocationFfProbeResult GetAzureFfProbeResult(LibraryRecordData record, LibraryChapterData chapter)
        {
            var videoFileInfoManager = services.GetService<VideoFileInfoManager>();
            var resolver = services.GetService<RecordResolutionResolver>();
            var proxy = services.GetService<IWebProxy>();
            var ffProbeReader = services.GetService<IFfProbeMediaReader>();
            var cvhUser = services.GetService<CvHomeUser>();
            var cvhAdmin = services.GetService<CvHomeAdmin>();
            var eduApiClient = services.GetService<IWebplayerApiClient>();
            var chapterId = chapter.Id;
            var checksum = chapter.Checksum;
            var extension = chapter.FileExtension;
            var trackingCode = record.TrackingCode;

            return LibraryContentValidatorUtil.GetAzureFfProbeResult(eduApiClient, videoFileInfoManager, resolver, proxy, ffProbeReader, cvhUser, cvhAdmin, chapterId, checksum, extension, trackingCode);

        }

        /// <summary>
        /// Each failed step reports the outcome through the deletion reporter and then throws
        /// LibraryContentValidatorException. Validate turns that into a Validated event with Valid
        /// false. The order matters: the cache copy must exist and probe before the Azure side is
        /// checked.
        /// </summary>
        private LibraryFileStatus ValidateAzureBinaryContentStatus(LibraryRecordData record, LibraryChapterData chapter)
        {
            var reporter = services.GetService<ILibraryContentDeletionReporter>();
            var existsInBinary = DoesDataExistInBinary(chapter);
            if (!existsInBinary)
            {
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, savingStatus, ProcessStatus.IgrFileStatusCheckCouldNotFetch4096,
                    ErrorMessageText.NotExistsInBinary);
                throw new LibraryContentValidatorException(ErrorMessageText.NotExistsInBinary);
            }
            var ffProbe = GetBinaryFfProbeResult(chapter);

            if (ffProbe == null)
            {
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, savingStatus, ProcessStatus.IgrFileStatusCheckCouldNotFetch4096,
                    ErrorMessageText.FfProbeResultNotAvialableBinary);
                throw new LibraryContentValidatorException(ErrorMessageText.FfProbeResultNotAvialableBinary);
            }

            // The resolved location is reused for both the existence check and the first Azure
            // probe.
            var resolution = GetChapterLocation(chapter);
            // The variable is reused here to hold the Azure existence result.
            existsInBinary = DoesDataExistInAzure(record, chapter, resolution);

            if (!existsInBinary)
            {
                // Try another Way
                existsInBinary = DoesDataExistInAzure(record, chapter);
                if (!existsInBinary)
                {
                    LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, savingStatus, ProcessStatus.IgrFileStatusCheckCouldNotFetch4096,
                      ErrorMessageText.NotExistsInAzure);
                    throw new LibraryContentValidatorException(ErrorMessageText.NotExistsInAzure);
                }
            }


            // Probes the resolved location even when existence was confirmed only by the fallback.
            LocationFfProbeResult azureProbeResult = GetAzureFfProbeResult(record, chapter, resolution);

            if (azureProbeResult == null || azureProbeResult.result == null)
            {

                // A first probe failure is reported with the location's name but does not throw;
                // the fallback probe runs next.
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, savingStatus, ProcessStatus.IgrFileStatusCheckCouldNotFetch4096,
                    string.Format(ErrorMessageText.FfProbeResultNotAvialableAzureSinglePattern, resolution.ToString()));

                // Try another way to get ffprobe
                azureProbeResult = GetAzureFfProbeResult(record, chapter);
            }

            // Reached with a null result only when both probe attempts failed.
            if (azureProbeResult == null || azureProbeResult.result == null)
            {
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, savingStatus, ProcessStatus.IgrFileStatusCheckCouldNotFetch4096,
                        ErrorMessageText.FfProbeResultNotAvialableAzureAll);
                throw new LibraryContentValidatorException(ErrorMessageText.FfProbeResultNotAvialableAzureAll);
            }

            var returnFileStatus = LibraryFileStatus.None;
            // Validation passes only when the cache and Azure durations match, as judged by the
            // util. A mismatch is reported and thrown like the other failures.
            if (LibraryContentValidatorUtil.IsSameDuration(ffProbe, azureProbeResult.result))
            {
                returnFileStatus |= LibraryFileStatus.ValidatedByBinaryContentFromServer;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, savingStatus, ProcessStatus.IgrFileStatusCheckSuccess256, null);
            }
            else
            {
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, savingStatus, 
                    ProcessStatus.IgrFileStatusCheckCouldNotFetch4096, ErrorMessageText.DifferentDurationAzureBinary);
                throw new LibraryContentValidatorException(ErrorMessageText.DifferentDurationAzureBinary);
            }

            // Any value returned from here carries the validator's flag, because every other
            // outcome throws.
            return returnFileStatus;
        }

        private void SaveValidationResult(int chapterId, LibraryFileStatus fileStatus)
        {
            // Nothing is written for None, so failed or skipped runs leave the stored status
            // untouched.
            if (fileStatus == LibraryFileStatus.None)
            {
                return;
            }
            var writer = services.GetService<ILibraryDataWriter>();
            // Adds the flag to the chapter's stored status. The next Validate call then finds it
            // through GetSavedFileStatus and skips the checks.
            writer.AddChapterFileStatus(chapterId, fileStatus);
        }

        /// <summary>
        /// Assigned once in the constructor and never changed afterwards.
        /// </summary>
        private LibraryFileStatus savingStatus;

        #endregion
    }

}
