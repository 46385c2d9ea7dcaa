/*
 * Checks whether a chapter's content exists on the local cache server and in Azure storage, and
 * whether the two copies agree, then records the outcome as a chapter file status. Validate first
 * reuses a status already saved for this validator. It then checks that local caching is on and
 * that the cache server is reachable. Only after that does ValidateAzureCacheContentStatus run the
 * step-by-step comparison. Each failing step reports a tracking message and then throws
 * LibraryContentValidatorException, which Validate turns into a Validated event with Valid set to
 * false. Every collaborator (data reader and writer, reporter, proxy, API clients, ffprobe reader)
 * is resolved from the service container built over the parent provider.
 */
namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator {
    using System;
    using System.ComponentModel.Design;
    using ElvaRia.Data.Local;
    using ElvaRia.Library.Api.Client;
    using ElvaRia.Library.Components;
    using ElvaRia.Library.Components.Host;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Conversion;
    using ElvaRia.Upload.Components.Controller.Database;
    using ElvaRia.Upload.Components.Controller.FFProbe;
    using ElvaRia.Upload.Components.Net;
    using System.IO;
    using System.Net;

#pragma warning disable 1591
  /// <summary>
  /// 로컬 캐시 서버의 결과를 확인하여 상태 정보를 등록 또는 삭제한다.
  /// </summary>
    internal class LibraryContentAzureCacheContentByServerValidator: IDisposable, IServiceProvider, ILibraryContentValidator {
        /// <summary>
        /// Set once the service container has been disposed, so repeated Dispose calls or a later
        /// finalizer run do nothing more.
        /// </summary>
        bool disposed;
        /// <summary>
        /// Child container over the parent provider: services added here are found first, and
        /// lookups that miss fall back to the parent.
        /// </summary>
        ServiceContainer services;
        string localCacheServerAddress;
        EventHandler<LibraryContentValidatorEventArgs> validatingHandler;
        EventHandler<LibraryContentValidatorEventArgs> validatedHandler;
        /// <summary>
        /// Three states: null until the first Validate call that reaches the server check, then the
        /// result of that check. The result is kept for the life of this instance, so a server
        /// found unavailable stays unavailable for every later chapter.
        /// </summary>
        bool? localCacheServerAvailable;
        /// <summary>
        /// The single status flag this validator owns, used to mask saved statuses, to report
        /// results and to fill ExpectingLibraryFileStatus on every event.
        /// </summary>
        LibraryFileStatus savingStatus;

        /// <summary>
        /// 로컬 캐시 서버 주소.
        /// </summary>
        /// <value>The local cache server address value.</value>
        public string LocalCacheServerAddress {
            get {
                return localCacheServerAddress;
            }
            // Null or empty throws ArgumentException. The stored value is only replaced when it
            // differs from the current one.
            set {
                if(string.IsNullOrEmpty(value)) {
                    throw new ArgumentException("local cache server address cannot be empty.");
                } else if(localCacheServerAddress != value) {
                    localCacheServerAddress = value.TrimEnd(Path.AltDirectorySeparatorChar);
                }
            }
        }


        #region Constructor
        /// <summary>
        /// Only fixes the owned flag; the cache server address must be set through
        /// LocalCacheServerAddress before it is used.
        /// </summary>
        public LibraryContentAzureCacheContentByServerValidator(System.IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            this.savingStatus = LibraryFileStatus.IsCheckedFromAzureCacheContentByServer;
        }
        ~LibraryContentAzureCacheContentByServerValidator() {
            Dispose(false);
        }
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Ignores the disposing argument and swallows any exception from the container, so neither
        /// Dispose nor the finalizer throws.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if(this.disposed == false) {
                try {
                    this.services.Dispose();
                } catch { }
                this.disposed = true;
            }
        }
        #endregion Constructor


        #region IServiceProvider Members
        /// <summary>
        /// Explicit implementation, reached through the IServiceProvider interface; the
        /// GetService&lt;T&gt; calls in this class resolve through it.
        /// </summary>
        object System.IServiceProvider.GetService(Type serviceType) {
            if(this.services != null) {
                return this.services.GetService(serviceType);
            }
            return null;
        }
        #endregion IServiceProvider Members

        #region ILibraryContentValidator Members
        event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validating {
            add {
                validatingHandler += value;
            }
            remove {
                validatingHandler -= value;
            }
        }
        event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validated {
            add {
                validatedHandler += value;
            }
            remove {
                validatedHandler -= value;
            }
        }
        /// <summary>
        /// A status counts as valid only when it contains this validator's flag; other bits are
        /// ignored.
        /// </summary>
        bool ILibraryContentValidator.IsValid(LibraryFileStatus fileStatus) {
            return this.IsFileStatusValid(fileStatus);
        }
        /// <summary>
        /// Outcomes, in order: a saved flag returns at once without any network call. Disabled
        /// local caching or an unreachable server returns Unknown. A completed check saves and
        /// returns the flag. A LibraryContentValidatorException returns Unknown with Valid false.
        /// Any other exception leaves Validate without raising Validated.
        /// </summary>
        LibraryFileStatus ILibraryContentValidator.Validate(int chapterId) {
            this.OnValidating(new LibraryContentValidatorEventArgs { ChapterId = chapterId, ExpectingLibraryFileStatus = this.savingStatus });

            var dataReader = this.GetService<ILibraryDataReader>();

            // 360: 반드시 chapter 데이터가 필요한 것은 아님.
            var chapter = dataReader.GetChapter(chapterId);
            
            // Only this validator's bit is extracted, so flags written by other validators do not
            // count as a cached result here.
            var savedStatus = this.GetSavedFileStatus(chapter);
            if(savedStatus != LibraryFileStatus.Unknown) {
                // ValidatedByDatabaseStatus tells listeners the result came from the stored status
                // and no check was run.
                this.OnValidated(new LibraryContentValidatorEventArgs { ChapterId = chapterId, ExpectingLibraryFileStatus = this.savingStatus, Valid = true, ValidatedByDatabaseStatus = true });
                return savedStatus;
            }

            // 로컬 캐시 유효성 검증 자체가 실행되지 않은 것.
            if(LibraryContentValidatorUtil.IsLocalCacheEnabled() == false) {
                // Neither Valid nor Error is set here, which lets listeners tell "not run" apart
                // from success and failure.
                this.OnValidated(new LibraryContentValidatorEventArgs{ ChapterId = chapterId, ExpectingLibraryFileStatus = this.savingStatus });
                return LibraryFileStatus.Unknown;
            }

            // The parent record supplies the tracking code that the Azure lookups need.
            var recordId = chapter.ParentId;
            var record = dataReader.GetRecord(recordId);

            // 360: 로컬 캐시 처리를 기본으로 처리할 것이므로, 우선 저장소 연결을 확인.
            if(this.localCacheServerAvailable == null) {
                // The server probe runs only on the first call that gets this far; later calls
                // reuse the stored answer.
                IWebProxy webProxy = this.GetService<IWebProxy>();
                var serverAddress = this.localCacheServerAddress;
                this.localCacheServerAvailable = LibraryContentValidatorUtil.IsLocalCacheServerUpToDate(webProxy, serverAddress);
            }
            // The failure is reported before the event is raised, so the tracking message is
            // recorded even though nothing is saved through the data writer.
            if(this.localCacheServerAvailable == false) {
                var deletionReporter = this.GetService<ILibraryContentDeletionReporter>();
                var processStatus = ProcessStatus.CvHomeAssetDBSyncFailed;
                var libraryFileStatus = this.savingStatus;
                var trackingResult = ErrorMessageText.ServerServiceNotAvailableForValidation;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(deletionReporter, record, chapter, libraryFileStatus, processStatus, trackingResult);

                // 물리 파일 자체를 확인하지 못하므로 더 이상 확인하지 않는다.
                this.OnValidated(new LibraryContentValidatorEventArgs { ChapterId = chapterId, Error = new Exception(trackingResult), ExpectingLibraryFileStatus = this.savingStatus });
                return LibraryFileStatus.Unknown;
            }

            // Stays Unknown if the check throws, so a failed validation returns Unknown and
            // SaveValidationResult is not reached.
            var result = LibraryFileStatus.Unknown;
            try {
                result = this.ValidateAzureCacheContentStatus(record, chapter);
                // The result is saved before Validated is raised, so listeners that read the
                // chapter back see the new flag.
                this.SaveValidationResult(chapterId, result);
                this.OnValidated(new LibraryContentValidatorEventArgs { ChapterId = chapterId, ExpectingLibraryFileStatus = this.savingStatus, Progress = 100.0, Valid = true });
            } catch(LibraryContentValidatorException ex) {
                // Only validator exceptions are caught; the failure has already been reported
                // inside ValidateAzureCacheContentStatus.
                this.OnValidated(new LibraryContentValidatorEventArgs { ChapterId = chapterId, Error = ex, ExpectingLibraryFileStatus = this.savingStatus, Valid = false });
            }
            return result;
        }
        #endregion


        #region Handler
        /// <summary>
        /// Handlers run synchronously on the calling thread, so an exception thrown by a handler
        /// propagates out of Validate.
        /// </summary>
        private void OnValidating(LibraryContentValidatorEventArgs e) {
            if(validatingHandler != null) {
                validatingHandler(this, e);
            }
        }
        private void OnValidated(LibraryContentValidatorEventArgs e) {
            if(validatedHandler != null) {
                validatedHandler(this, e);
            }
        }
        #endregion Handler

        /// <summary>
        /// Bit test: true when every bit of the flag is present, whatever other flags are set.
        /// </summary>
        private bool IsFileStatusValid(LibraryFileStatus fileStatus) {
            if((fileStatus & LibraryFileStatus.IsCheckedFromAzureCacheContentByServer) == LibraryFileStatus.IsCheckedFromAzureCacheContentByServer) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// 검증 결과 상태 값을 추출한다.
        /// 전체 상태 정보를 가져오면 안된다.
        /// </summary>
        /// <param name="chapter">챕터 정보.</param>
        /// <returns>검증 결과.</returns>
        private LibraryFileStatus GetSavedFileStatus(LibraryChapterData chapter) {
            // The AND keeps only the owned flag. The result is either that flag or whatever the
            // masked value is, which Validate compares with Unknown.
            var status = chapter.FileStatus;
            return status & this.savingStatus;
        }

        /// <summary>
        /// Existence check against the local cache server, keyed by chapter id, checksum and file
        /// extension.
        /// </summary>
        private bool DoesLocalCacheExist(LibraryChapterData chapter) {
            var locationManager = this.GetService<VideoFileInfoManager>();
            var recordResolutionResolver = this.GetService<RecordResolutionResolver>();
            var serverAddress = this.localCacheServerAddress;
            var chapterId = chapter.Id;
            var md5 = chapter.Checksum;
            var fileExtension = chapter.FileExtension;
            return LibraryContentValidatorUtil.DoesDataExistInLocalCache(locationManager, recordResolutionResolver, serverAddress, chapterId, md5, fileExtension);
        }

        /// <summary>
        /// 로컬 캐시에 적용된 FFProbe결과를 얻는다.
        /// </summary>
        /// <param name="chapter">챕터정보.</param>
        /// <returns>FfProbe결과.</returns>
        private LocationFfProbeResult GetLocalCacheFfProbeResult(LibraryChapterData chapter) {
            // The returned result carries both the ffprobe data and the storage location the
            // cached file maps to; null means no result could be obtained.
            var locationManager = this.GetService<VideoFileInfoManager>();
            var recordResolutionResolver = this.GetService<RecordResolutionResolver>();
            var serverAddress = this.localCacheServerAddress;
            var chapterId = chapter.Id;
            var md5 = chapter.Checksum;
            var fileExtension = chapter.FileExtension;
            var ffProbeMediaReader = this.GetService<IFfProbeMediaReader>();
            return LibraryContentValidatorUtil.GetLocalCacheFfProbeResult(locationManager, recordResolutionResolver, ffProbeMediaReader, serverAddress, chapterId, md5, fileExtension);
        }

        /// <summary>
        /// 지정 저장소에서 데이터가 존재하는지 확인한다.
        /// </summary>
        /// <param name="record">기록영상정보.</param>
        /// <param name="chapter">챕터정보.</param>
        /// <param name="location">저장소 종류.</param>
        /// <returns>데이터 존재여부.</returns>
        private bool DoesDataExistInAzure(LibraryRecordData record, LibraryChapterData chapter, DataLocations location) {
            // Checks one given storage location only; the overload without a location searches
            // more widely.
            var proxy = this.GetService<IWebProxy>();
            var cvHomeUser = this.GetService<CvHomeUser>();
            var cvHomeAdmin = this.GetService<CvHomeAdmin>();
            var webPlayerApiClient = this.GetService<IWebplayerApiClient>();
            var chapterId = chapter.Id;
            var md5 = chapter.Checksum;
            var trackingCode = record.TrackingCode;
            return LibraryContentValidatorUtil.DoesDataExistInAzure(webPlayerApiClient, proxy, cvHomeUser, cvHomeAdmin, chapterId, location, md5, trackingCode);
        }

        /// <summary>
        /// Fallback used when the location taken from the local cache does not hold the data. It
        /// also passes the location manager, resolution resolver and file extension, so the helper
        /// can work out candidate locations itself.
        /// </summary>
        private bool DoesDataExistInAzure(LibraryRecordData record, LibraryChapterData chapter) {
            var locationManager = this.GetService<VideoFileInfoManager>();
            var recordResolutionResolver = this.GetService<RecordResolutionResolver>();
            var proxy = this.GetService<IWebProxy>();
            var cvHomeUser = this.GetService<CvHomeUser>();
            var cvHomeAdmin = this.GetService<CvHomeAdmin>();
            var webPlayerApiClient = this.GetService<IWebplayerApiClient>();
            var chapterId = chapter.Id;
            var md5 = chapter.Checksum;
            var fileExtension = chapter.FileExtension;
            var trackingCode = record.TrackingCode;
            return LibraryContentValidatorUtil.DoesDataExistInAzure(webPlayerApiClient, locationManager, recordResolutionResolver, proxy, cvHomeUser, cvHomeAdmin, chapterId, md5, fileExtension, trackingCode);
        }

        /// <summary>
        /// Azure에 적용된 FFProbe결과를 얻는다.
        /// </summary>
        /// <param name="record">기록영상정보.</param>
        /// <param name="chapter">챕터정보.</param>
        /// <param name="location">저장소 종류.</param>
        /// <returns>FfProbe결과.</returns>
        private LocationFfProbeResult GetAzureFfProbeResult(LibraryRecordData record, LibraryChapterData chapter, DataLocations location) {
            // The location manager and resolution resolver are resolved here but are not passed
            // on; only the given location is probed.
            var locationManager = this.GetService<VideoFileInfoManager>();
            var recordResolutionResolver = this.GetService<RecordResolutionResolver>();
            var proxy = this.GetService<IWebProxy>();
            var ffProbeMediaReader = this.GetService<IFfProbeMediaReader>();
            var cvHomeUser = this.GetService<CvHomeUser>();
            var cvHomeAdmin = this.GetService<CvHomeAdmin>();
            var webPlayerApiClient = this.GetService<IWebplayerApiClient>();
            var chapterId = chapter.Id;
            var md5 = chapter.Checksum;
            var trackingCode = record.TrackingCode;

            return LibraryContentValidatorUtil.GetAzureFfProbeResult(webPlayerApiClient, proxy, ffProbeMediaReader, cvHomeUser, cvHomeAdmin, chapterId, location, md5, trackingCode);
        }

        /// <summary>
        /// 모든 저장소에서 Azure에 적용된 FFProbe결과를 얻는다.
        /// </summary>
        /// <param name="record">기록영상정보.</param>
        /// <param name="chapter">챕터정보.</param>
        /// <returns>FfProbe결과.</returns>
        private LocationFfProbeResult GetAzureFfProbeResult(LibraryRecordData record, LibraryChapterData chapter) {
            // Fallback used when the single-location probe yields no ffprobe data.
            var locationManager = this.GetService<VideoFileInfoManager>();
            var recordResolutionResolver = this.GetService<RecordResolutionResolver>();
            var proxy = this.GetService<IWebProxy>();
            var ffProbeMediaReader = this.GetService<IFfProbeMediaReader>();
            var cvHomeUser = this.GetService<CvHomeUser>();
            var cvHomeAdmin = this.GetService<CvHomeAdmin>();
            var webPlayerApiClient = this.GetService<IWebplayerApiClient>();
            var chapterId = chapter.Id;
            var md5 = chapter.Checksum;
            var fileExtension = chapter.FileExtension;
            var trackingCode = record.TrackingCode;

            return LibraryContentValidatorUtil.GetAzureFfProbeResult(webPlayerApiClient, locationManager, recordResolutionResolver, proxy, ffProbeMediaReader, cvHomeUser, cvHomeAdmin, chapterId, md5, fileExtension, trackingCode);
        }

        /// <summary>
        /// Azure Cache를 사용할 준비가 되어 있는지 확인.
        /// Current,DB Cache 상태 정보, Azure 파일 존재 여부.
        /// 각각의 결과를 DB에 저장.
        /// </summary>
        /// <param name="record">Record.</param>
        /// <param name="chapter">Chapter.</param>
        /// <returns>Validated file status.</returns>
        private LibraryFileStatus ValidateAzureCacheContentStatus(LibraryRecordData record, LibraryChapterData chapter) {
            // Runs five steps and stops at the first one that fails. Each failure reports
            // CvHomeAssetDBSyncFailed with its own message and then throws. Only a duration match
            // between the local cache copy and the Azure copy returns the flag.
            var reporter = this.GetService<ILibraryContentDeletionReporter>();
            var chapterId = chapter.Id;

            // 1. Azure Local Cache 서버에 데이터가 존재하는지 확인한다.
            var localCacheExists = this.DoesLocalCacheExist(chapter);
            // Without a local copy there is nothing to compare, so no Azure call is made.
            if(localCacheExists == false) {
                var processStatus = ProcessStatus.CvHomeAssetDBSyncFailed;
                var libraryFileStatus = this.savingStatus;
                var trackingResult = ErrorMessageText.NotExistsInLocalCache;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);

                // 물리 파일 자체를 확인하지 못하므로 더 이상 확인하지 않는다.
                throw new LibraryContentValidatorException(trackingResult);
            }

            // 2. Azure Local Cache 서버에서 FFProbe 결과를 얻는다.
            var localCacheFfProbeResult = this.GetLocalCacheFfProbeResult(chapter);
            // The local ffprobe result is needed twice: for its location and, in step 5, for its
            // duration.
            if(localCacheFfProbeResult == null) {
                var processStatus = ProcessStatus.CvHomeAssetDBSyncFailed;
                var libraryFileStatus = this.savingStatus;
                var trackingResult = ErrorMessageText.FfProbeResultNotAvialableLocalCache;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);

                // FFProbe 결과를 확인하지 못하므로 더 이상 확인하지 않는다.
                throw new LibraryContentValidatorException(trackingResult);
            }

            // The location where the local cache says the file lives is tried first in steps 3 and
            // 4.
            var location = localCacheFfProbeResult.location;

            // 3. 선택된 저장소에 데이터가 존재하는지 확인한다.
            var existsInAzure = this.DoesDataExistInAzure(record, chapter, location);
            if(existsInAzure == false) {
                // Second chance across locations. Even if this succeeds, step 4 still starts with
                // the location from the local cache.
                existsInAzure = this.DoesDataExistInAzure(record, chapter);
                if(existsInAzure == false) {
                    var processStatus = ProcessStatus.CvHomeAssetDBSyncFailed;
                    var libraryFileStatus = this.savingStatus;
                    var trackingResult = ErrorMessageText.NotExistsInAzure;
                    LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);

                    // 물리 파일 자체를 확인하지 못하므로 더 이상 확인하지 않는다.
                    throw new LibraryContentValidatorException(trackingResult);
                }
            }

            // 4. 저장소에서 FFProbe 결과를 얻는다.
            var ffProbeResult = this.GetAzureFfProbeResult(record, chapter, location);
            // Missing data is reported as a tracking message but does not fail yet; the
            // all-locations probe below gets a chance first.
            if(ffProbeResult == null || ffProbeResult.result == null) {
                var processStatus = ProcessStatus.CvHomeAssetDBSyncFailed;
                var libraryFileStatus = this.savingStatus;
                var trackingResult = string.Format(ErrorMessageText.FfProbeResultNotAvialableAzureSinglePattern, location.ToString());
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);

                ffProbeResult = this.GetAzureFfProbeResult(record, chapter);
            }

            // 5. 확인되는 FFProbe가 없거나 로컬 캐시서버와 상이하면 삭제한다.
            if(ffProbeResult == null || ffProbeResult.result == null) {
                // Either probe may have left a null result or a result without data, so both cases
                // are checked again.
                var processStatus = ProcessStatus.CvHomeAssetDBSyncFailed;
                var libraryFileStatus = this.savingStatus;
                var trackingResult = ErrorMessageText.FfProbeResultNotAvialableAzureAll;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);

                // 모든 저장소에서 FFProbe 결과를 확인하지 못하므로 더 이상 확인하지 않는다.
                throw new LibraryContentValidatorException(trackingResult);
            } else {
                var result = LibraryFileStatus.Unknown;
                // Only duration is compared; the rule for "same" lives in IsSameDuration.
                if(LibraryContentValidatorUtil.IsSameDuration(localCacheFfProbeResult.result, ffProbeResult.result)) {
                    result |= LibraryFileStatus.IsCheckedFromAzureCacheContentByServer;

                    var processStatus = ProcessStatus.None;
                    var libraryFileStatus = this.savingStatus;
                    string trackingResult = null;
                    // The success report uses ProcessStatus.None with a null tracking message.
                    LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);
                } else {
                    var processStatus = ProcessStatus.CvHomeAssetDBSyncFailed;
                    var libraryFileStatus = this.savingStatus;
                    var trackingResult = ErrorMessageText.DifferentDurationAzureLocalCache;
                    LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);
                    // A mismatch counts as a failure, so Validate returns Unknown and saves
                    // nothing.
                    throw new LibraryContentValidatorException(trackingResult);
                }
                return result;
            }
        }

        /// <summary>
        /// Unknown is never written, so only a successful check adds the flag to the chapter's
        /// stored status.
        /// </summary>
        private void SaveValidationResult(int chapterId, LibraryFileStatus fileStatus) {
            if(fileStatus == LibraryFileStatus.Unknown) {
                return;
            }
            var dataWriter = this.GetService<ILibraryDataWriter>();
            dataWriter.AddChapterFileStatus(chapterId, fileStatus);
        }

    }    

    #pragma warning restore 1591

}
