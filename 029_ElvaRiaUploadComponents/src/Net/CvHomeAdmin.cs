/*
 * Extends the wsAdmin service client with wrapper methods. Each wrapper passes a base call as a
 * delegate, together with its arguments, to WebServiceUtil.MakeWebServiceCall and returns the
 * typed result. Several wrappers choose between a storage path and a library path by location, or
 * map a DataLocations value to a container string before making the call. The GetWebRequest
 * override customizes and authenticates each request the base client builds through it.
 * AzureDataUploader calls InitiateUploadInThread, GetPartUploadInfoInThread and
 * CompleteUploadInThread, in that order, for one upload.
 */
using System;
using System.Net;

using ElvaRia.Upload.Components.au.com.elvaria.home;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Components.Net
{
    public class CvHomeAdmin : wsAdmin
    {
        #region Public Methods

        /// <summary>
        /// Gives a video link for library that the target data can be downloaded by library client.
        /// </summary>
        /// <param name="checksum">Checksum of the video.</param>
        /// <param name="username">User name of caller.</param>
        /// <param name="location">Azure Storage Container Name</param>
        /// <returns>A URL that contains the video.</returns>
        public string GetVideoLinkForLibraryInThread(string checksum, string username, DataLocations location)
        {
            string url;
            
            // Every location except WMV_300 asks for the storage link, while WMV_300 uses the
            // library link call. Both calls take only the checksum and user name, so location
            // decides only which call is made.
            if (location != DataLocations.WMV_300)
            {
                url = WebServiceUtil.MakeWebServiceCall<string>(new Func<string, string, string>(GetVideoLinkFromAzure), checksum, username);
            }
            else
            {
                url = WebServiceUtil.MakeWebServiceCall<string>(new Func<string, string, string>(GetVideoLinkForLibrary), checksum, username);
            }

            return url;
        }

        /// <summary>
        /// Gives an embedded video link for library that the target data can be downloaded by library client.
        /// </summary>
        /// <param name="checksum">Checksum of the video.</param>
        /// <param name="username">User name of caller.</param>
        /// <param name="location">Azure Storage Container Name</param>
        /// <returns>A URL that contains the video.</returns>
        public string GetEmbeddedVideoLinkForLibraryInThread(string checksum, string username, DataLocations location)
        {
            string url;

            // Same split as GetVideoLinkForLibraryInThread, using the embedded-link calls.
            if (location != DataLocations.WMV_300)
            {
                url = WebServiceUtil.MakeWebServiceCall<string>(new Func<string, string, string>(GetEmbeddedVideoLinkFromAzure), checksum, username);
            }
            else
            {
                url = WebServiceUtil.MakeWebServiceCall<string>(new Func<string, string, string>(GetEmbeddedVideoLinkForLibrary), checksum, username);
            }

            return url;
        }

        /// <summary>
        /// Sends the full category structure update with the account credentials and returns the
        /// service's bool result unchanged.
        /// </summary>
        public bool FullReSync_GetSendCategoryStructureUpdateInThread(string HomeUsername, string HomePassword, VideoProxyForFullUpdate[] CategoryUpdates)
        {
            return WebServiceUtil.MakeWebServiceCall<bool>(new Func<string, string, VideoProxyForFullUpdate[], bool>(FullReSync_GetSendCategoryStructureUpdate), HomeUsername, HomePassword, CategoryUpdates);
        }


        /// <summary>
        /// Returns the Settings object the service gives for these credentials, passed through from
        /// MakeWebServiceCall.
        /// </summary>
        public Settings ValidateAccountForLibraryInThread(string HomeUsername, string HomePassword)
        {
            return WebServiceUtil.MakeWebServiceCall<Settings>(new Func<string, string, Settings>(ValidateAccountForLibrary), HomeUsername, HomePassword);
        }

        public CustomerInfo GetCustomerInfoInThread(string HomeUsername, string HomePassword)
        {
            return WebServiceUtil.MakeWebServiceCall<CustomerInfo>(new Func<string, string, CustomerInfo>(GetCustomerInfo), HomeUsername, HomePassword);
        }

        /// <summary>
        /// Initiate the video uploading.
        /// </summary>
        /// <param name="username">Account name</param>
        /// <param name="password">Password</param>
        /// <param name="identifier">Identifier of the file to be uploaded. Eg: a checksum.</param>
        /// <param name="location">The location in Azure Storage V2 where the upload File is targeted to.</param>
        /// <param name="size">Size of the file to be uploaded.</param>
        /// <returns>An URL object that guides where the uploading data should be targeted to.</returns>
        public PutInfo SyncLybraryServerVideoUploadLocationV2InThread(string username, string password, string identifier, DataLocations location, long size)
        {
            // Storage locations send a container value and the file size; WMV_300 takes the path
            // below, where size is not sent.
            if (location != DataLocations.WMV_300)
            {
                var target = GetTargetValueForFileUploadService(location);
                return WebServiceUtil.MakeWebServiceCall<PutInfo>(
                    new SyncLybraryServerVideoUploadLocationToAzureDelegate(SyncLybraryServerVideoUploadLocationToAzure),
                    username, password, identifier, target, size);
            }
            
            // The chapter call runs first and its VideoChapter result is discarded; only the
            // second call's PutInfo is returned.
            WebServiceUtil.MakeWebServiceCall<VideoChapter>(
                new Func<string, string, string, VideoChapter>(SyncLybraryServerUploadRequestWithChapter),
                username, password, identifier);

            return WebServiceUtil.MakeWebServiceCall<PutInfo>(
                new Func<string, string, string, PutInfo>(SyncLybraryServerVideoUploadLocation),
                username, password, identifier);
        }

        /// <summary>
        /// Marked obsolete with the error flag set to true, so any call to this method fails to
        /// compile.
        /// </summary>
        [ObsoleteAttribute("Use SyncLybraryServerVideoUploadConfirmAzure instead.", true)]
        public bool SyncLybraryServerVideoUploadConfirmInThread(string username, string password, string identifier, DataLocations location)
        {
            if (location != DataLocations.WMV_300)
            {
                var target = GetTargetValueForFileUploadService(location);
                return WebServiceUtil.MakeWebServiceCall<bool>(
                    new Func<string, string, string, string, bool>(SyncLybraryServerVideoUploadConfirmAzure),
                    username, password, identifier, target);
            }
            
            // WMV_300 has no confirm call here and always yields false.
            return false;
        }

        /// <summary>
        /// Forwards to the overload below with secured set to false.
        /// </summary>
        public PutInfo GetPartialDataPutInfoToAzureInThread(string username, string password, DataLocations location, string checksum, int partId, long partSize)
        {
            return GetPartialDataPutInfoToAzureInThread(username, password, location, checksum,
                                                        partId, partSize, false);
        }

        public PutInfo GetPartialDataPutInfoToAzureInThread(string username, string password,
                                                            DataLocations location, string checksum,
                                                            int partId, long partSize, bool secured)
        {
            // The location is turned into its container value; the checksum, part id and part size
            // pass through unchanged.
            var target = GetTargetValueForFileUploadService(location);
            return WebServiceUtil.MakeWebServiceCall<PutInfo>(
                new GetPartialDataPutInfoToAzureDelegate(GetPartialDataPutInfoToAzure),
                username, password, target, checksum, partId, partSize);
        }

        public bool CommitPartialDataPutToAzureInThread(string username,
                                                        string password, DataLocations location,
                                                        string checksum, int[] partIds)
        {
            // Forwards to the overload below with secured set to false.
            return CommitPartialDataPutToAzureInThread(username, password, location, checksum,
                                                       partIds, false);
        }

        public bool CommitPartialDataPutToAzureInThread(string username,
                                                        string password, DataLocations location,
                                                        string checksum, int[] partIds, bool secured)
        {
            // Commits by part ids only, with no ETags, unlike CompleteUploadInThread.
            var target = GetTargetValueForFileUploadService(location);
            return WebServiceUtil.MakeWebServiceCall<bool>(
                new CommitPartialDataPutToAzureInThreadDelegate(CommitPartialDataPutToAzure),
                username, password, target, checksum, partIds);
        }

        /// <summary>
        /// Returns the service's answer to whether data for this checksum exists in the location's
        /// container.
        /// </summary>
        public bool IsDataAvailableInAzureInThread(string username, string password, DataLocations location, string checksum)
        {
            var target = GetTargetValueForFileUploadService(location);
            return WebServiceUtil.MakeWebServiceCall<bool>(
                new Func<string, string, string, string, bool>(IsDataAvailableInAzure),
                username, password, target, checksum);
        }

        /// <summary>
        /// Takes the container name as a string, unlike the DataLocations overloads above, so the
        /// caller does its own mapping.
        /// </summary>
        public PutInfo GetPartialDataUploadInfoInThread(string userName, string password, string containerName, string identifier, int partId, long partSize)
        {
            return WebServiceUtil.MakeWebServiceCall<PutInfo>(
                new GetPartialDataUploadInfoInThreadDelegate(GetPartialDataUploadInfo),
                userName, password, containerName, identifier, partId, partSize);
        }

        public bool CommitAllPartialDataToCloudInThread(string userName, string password, string containerName, string identifier, int[] partIds)
        {
            return WebServiceUtil.MakeWebServiceCall<bool>(
                new CommitAllPartialDataToCloudInThreadDelegate(CommitAllPartialDataToCloud),
                userName, password, containerName, identifier, partIds);
        }

        /// <summary>
        /// First step of an upload: the response carries the upload id and the minimum and maximum
        /// chunk sizes that AzureDataUploader.Run reads.
        /// </summary>
        public RequestPartUploadResponse InitiateUploadInThread(string username, string password, string containerName,
            string identifier, CvFileType fileType)
        {
            return WebServiceUtil.MakeWebServiceCall<RequestPartUploadResponse>(
               new InitiateUploadInThreadDelegate(InitiateUpload), username, password, containerName, identifier, fileType);
        }

        /// <summary>
        /// Per-part step: returns the URL, method and headers for one part of the upload named by
        /// uploadId.
        /// </summary>
        public PutPartUploadResponse GetPartUploadInfoInThread(string username, string password, string uploadId,
            string containerName,
            string identifier, int partId, long partSize, CvFileType fileType)
        {
            return WebServiceUtil.MakeWebServiceCall<PutPartUploadResponse>(
                new GetPartUploadInfoInThreadDelegate(GetPartUploadInfo), username, password, uploadId, containerName, identifier, partId, partSize, fileType);
        }

        /// <summary>
        /// Final step: sends every part number with its ETag under the upload id and returns
        /// whether the service accepted them.
        /// </summary>
        public bool CompleteUploadInThread(string username, string password,
                                        string uploadId, string containerName, string identifier,
                                        Part[] parts, CvFileType fileType)
        {
            return WebServiceUtil.MakeWebServiceCall<bool>(
                new CompleteUploadInThreadDelegate(CompleteUpload), username, password, uploadId, containerName, identifier, parts, fileType);
        }

        #endregion Public methods

        #region Private Methods

        /// <summary>
        /// Each request the base client creates through this hook gets WebRequestUtil's
        /// customization and then its authentication step, in that order. The cast throws
        /// InvalidCastException if the base returns a request that is not an HttpWebRequest.
        /// </summary>
        protected override WebRequest GetWebRequest(Uri uri)
        {
            var request = (HttpWebRequest)base.GetWebRequest(uri);
            WebRequestUtil.CustomizeRequest(request);
            WebRequestUtil.TryAuthenticateConnection(request);
            return request;
        }

        /// <summary>
        /// Uses the same mapping as AzureDataUploader.ConvertToContainerName, including wmv-300 for
        /// WMV_300 and unlisted values; the two must change together to keep container names
        /// consistent.
        /// </summary>
        private string GetTargetValueForFileUploadService(DataLocations location)
        {
            string target = null;

            switch (location)
            {
                case DataLocations.MP4_240:
                    target = "240";
                    break;
                case DataLocations.MP4_360:
                    target = "360";
                    break;
                case DataLocations.MP4_480:
                    target = "480";
                    break;
                case DataLocations.MP4_720:
                    target = "720";
                    break;
                case DataLocations.MP4_1080:
                    target = "1080";
                    break;
                default:
                    target = "wmv-300";
                    break;
            }
            return target;
        }
        #endregion // Private methods

        #region Delegates

        /// <summary>
        /// Named delegate types matching base method signatures; each wrapper above whose call
        /// takes five or more arguments uses one of these, while shorter calls use Func.
        /// </summary>
        private delegate bool CommitAllPartialDataToCloudInThreadDelegate(string userName, string password, string containerName, string identifier, int[] partIds);

        private delegate bool CommitPartialDataPutToAzureInThreadDelegate(string username, string password, string target, string checksum, int[] partIds);

        private delegate bool CompleteUploadInThreadDelegate(string username, string password,
            string uploadId, string containerName, string identifier,
            Part[] parts, CvFileType fileType);

        private delegate PutPartUploadResponse GetPartUploadInfoInThreadDelegate(string username,
            string password, string uploadId, string containerName,
            string identifier, int partId, long partSize, CvFileType fileType);

        private delegate PutInfo GetPartialDataPutInfoToAzureDelegate(string username, string password, string target, string checksum, int partId, long partSize);

        private delegate PutInfo GetPartialDataUploadInfoInThreadDelegate(string userName, string password, string containerName, string identifier, int partId, long partSize);

         private delegate RequestPartUploadResponse InitiateUploadInThreadDelegate(string username, string password, string containerName,
            string identifier, CvFileType fileType);

        private delegate PutInfo SyncLybraryServerVideoUploadLocationToAzureDelegate(string username, string password, string identifier, string target, long size);
        #endregion // Delegates
    }
}
