/*
 * Checks that a chapter's file can be fetched from Azure storage over HTTP and records the result
 * as the IsCheckedFromAzureStorageLocation status flag. Validate returns a flag already saved for
 * the chapter. Otherwise it runs ValidateAzureCacheStatus. That method walks candidate storage
 * locations, builds a URI for each through two APIs and probes them until one answers with
 * content. Success is reported and saved through the data writer. A miss is reported and thrown as
 * LibraryContentValidatorException, which Validate turns into a Validated event with Valid set to
 * false. Unlike the cache-server validator, there is no local-cache or server-availability
 * precheck.
 */
namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator {
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Design;
    using System.Net;
    using System.Text;
    using ElvaRia.Library.Api.Client;
    using ElvaRia.Library.Components;
    using ElvaRia.Library.Components.Host;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Conversion;
    using ElvaRia.Upload.Components.Controller.Database;
    using ElvaRia.Upload.Components.Net;

#pragma warning disable 1591
  /// <summary>
  /// 강의가 Azure 에 Cache 되었는지 검증한다.
  /// </summary>
    internal class LibraryContentAzureValidator: IDisposable, IServiceProvider, ILibraryContentValidator {
        bool disposed;
        ServiceContainer services;
        EventHandler<LibraryContentValidatorEventArgs> validatingHandler;
        EventHandler<LibraryContentValidatorEventArgs> validatedHandler;
        /// <summary>
        /// The single flag this validator owns, used for masking, reporting and event arguments.
        /// </summary>
        LibraryFileStatus savingStatus;


        #region Constructor
        public LibraryContentAzureValidator(System.IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
            this.savingStatus = LibraryFileStatus.IsCheckedFromAzureStorageLocation;
        }
        ~LibraryContentAzureValidator() {
            Dispose(false);
        }
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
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
        bool ILibraryContentValidator.IsValid(LibraryFileStatus fileStatus) {
            return IsFileStatusValid(fileStatus);
        }
        /// <summary>
        /// The same sequence as the cache-server validator minus the local-cache checks. A saved
        /// flag short-circuits; otherwise the check runs, and only a success is saved.
        /// </summary>
        LibraryFileStatus ILibraryContentValidator.Validate(int chapterId) {
            OnValidating(new LibraryContentValidatorEventArgs { ChapterId = chapterId, ExpectingLibraryFileStatus = this.savingStatus });

            var dataReader = this.GetService<ILibraryDataReader>();

            // 360: 반드시 chapter 데이터가 필요한 것은 아님.
            var chapter = dataReader.GetChapter(chapterId);
            
            var savedStatus = GetSavedFileStatus(chapter);
            if(savedStatus != LibraryFileStatus.Unknown) {
                OnValidated(new LibraryContentValidatorEventArgs { ChapterId = chapterId, ExpectingLibraryFileStatus = this.savingStatus, Valid = true, ValidatedByDatabaseStatus = true });
                return savedStatus;
            }

            var recordId = chapter.ParentId;
            var record = dataReader.GetRecord(recordId);

            // Remains Unknown when the check throws, which is what a failed validation returns.
            var result = LibraryFileStatus.Unknown;
            try {
                result = ValidateAzureCacheStatus(record, chapter);
                SaveValidationResult(chapterId, result);
                OnValidated(new LibraryContentValidatorEventArgs { ChapterId = chapterId, ExpectingLibraryFileStatus = this.savingStatus, Progress = 100.0, Valid = true });
            } catch(LibraryContentValidatorException ex) {
                OnValidated(new LibraryContentValidatorEventArgs { ChapterId = chapterId, Error = ex, ExpectingLibraryFileStatus = this.savingStatus, Valid = false });
            }
            return result;
        }
        #endregion


        #region Handler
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

        private bool IsFileStatusValid(LibraryFileStatus fileStatus) {
            if((fileStatus & LibraryFileStatus.IsCheckedFromAzureStorageLocation) == LibraryFileStatus.IsCheckedFromAzureStorageLocation) {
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
            // Masks the stored status to this validator's bit so other validators' flags are not
            // mistaken for its result.
            var status = chapter.FileStatus;
            return status & this.savingStatus;
        }

        /// <summary>
        /// Azure Cache 위치에서 데이터가 존재하는지 확인.
        /// </summary>
        /// <param name="record">Record.</param>
        /// <param name="chapter">Chapter.</param>
        /// <returns>Validated file status.</returns>
        private LibraryFileStatus ValidateAzureCacheStatus(LibraryRecordData record, LibraryChapterData chapter) {
            // Collects every input up front so the loop below only builds and probes URIs.
            var reporter = this.GetService<ILibraryContentDeletionReporter>();
            var locationManager = this.GetService<VideoFileInfoManager>();
            var recordResolutionResolver = this.GetService<RecordResolutionResolver>();
            var chapterId = chapter.Id;
            var md5 = chapter.Checksum;
            var fileExtension = chapter.FileExtension;

            var trackingCode = record.TrackingCode;
            var cvHomeUser = this.GetService<CvHomeUser>();
            var cvHomeAdmin = this.GetService<CvHomeAdmin>();
            var proxy = this.GetService<IWebProxy>();
            var webPlayerApiClient = this.GetService<IWebplayerApiClient>();

            // Candidate locations come from the helper in the order it returns them, and the loop
            // keeps that order. An empty result skips the loop and falls through to the failure
            // report.
            var equalOrGreaterDataLocations = LibraryContentValidatorUtil.GetEqualToGreaterLocations(locationManager, recordResolutionResolver, chapterId, md5, fileExtension);
            var allRequestedUris = new List<Uri>();
            Uri firstExistsUri = null;
            // For each location the web player API URI is tried before the home API URI. The first
            // URI that exists with a positive length ends the search.
            foreach(var equalOrGreaterDataLocation in equalOrGreaterDataLocations) {
                Uri currentUri = null;
                UriData uriData = null;

                // Sets the process-wide default proxy on every iteration, so it also applies to
                // any other WebRequest created in the process.
                WebRequest.DefaultWebProxy = proxy;
                currentUri = LibraryContentValidatorUtil.GetAzureUriWebPlayerApi(webPlayerApiClient, chapterId, md5, equalOrGreaterDataLocation, trackingCode);
                if(currentUri != null) {
                    allRequestedUris.Add(currentUri);
                    // Only existence and length are needed, so any response stream is closed right
                    // away to release the connection.
                    uriData = WebRequestUtil.GetUriData(proxy, currentUri);
                    if (uriData != null && uriData.Stream != null) uriData.Stream.Close();
                    // A zero-length response counts as missing, not found.
                    if(uriData != null && uriData.Exists && uriData.Length > 0) {
                        firstExistsUri = uriData.Uri;
                        break;
                    }
                }

                // Tried when the web player API gives no URI or the file is not there, and uses
                // only the checksum and location.
                currentUri = LibraryContentValidatorUtil.GetAzureUriHomeApi(cvHomeAdmin, cvHomeUser, md5, equalOrGreaterDataLocation);
                if(currentUri != null) {
                    allRequestedUris.Add(currentUri);
                    uriData = WebRequestUtil.GetUriData(proxy, currentUri);
                    if (uriData != null && uriData.Stream != null) uriData.Stream.Close();
                    if(uriData != null && uriData.Exists && uriData.Length > 0) {
                        firstExistsUri = uriData.Uri;
                        break;
                    }
                }
            }
            // The success report carries ProcessStatus.None and no tracking message.
            if(firstExistsUri != null) {
                var processStatus = ProcessStatus.None;
                var libraryFileStatus = this.savingStatus;
                string trackingResult = null;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);

                return LibraryFileStatus.IsCheckedFromAzureStorageLocation;
            }
            var errorBuilder = new StringBuilder();
            // AppendLine adds a line break after the text, so the reported and thrown message ends
            // with a newline.
            errorBuilder.AppendLine(ErrorMessageText.NotExistsInAzure);

            var errorMessage = errorBuilder.ToString();

            {
                var processStatus = ProcessStatus.CvHomeAssetDBSyncFailed;
                var libraryFileStatus = this.savingStatus;
                var trackingResult = errorMessage;
                LibraryContentValidatorUtil.TryReportFileStatusValidationResult(reporter, record, chapter, libraryFileStatus, processStatus, trackingResult);

                // The failure has just been reported; Validate catches this exception and raises
                // Validated with Valid set to false.
                throw new LibraryContentValidatorException(errorMessage);
            }
        }

        /// <summary>
        /// Unknown is never written; only the returned success flag is added to the chapter's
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
