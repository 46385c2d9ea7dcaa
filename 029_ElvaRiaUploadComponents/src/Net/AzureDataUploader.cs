/*
 * Uploads a local video file to cloud storage in parts and reports progress and outcome through
 * the controller's events. Run gets the user and home service from the service provider, then
 * starts an upload to obtain an upload id and the allowed chunk size range. PutFileByPart then
 * sends the file one chunk at a time, each through PutPartialFile, which asks the service for a
 * per-part URL and headers and streams that byte range. The collected part numbers and ETags are
 * finally committed with CommitPartialDataPut under the same upload id. _uploadId, _chunkSize and
 * _dataTotal are instance state shared by these steps, so the initiate call must come before the
 * part uploads and the commit.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;

using ElvaRia.Upload.Components.au.com.elvaria.home;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Components.Net
{
    public class AzureDataUploader : Controller.AbstractController
    {
        /// <summary>
        /// Default chunk size in bytes; Run clamps it to the range the service returns.
        /// </summary>
        public const int MAX_BLOCK_SIZE = 5242880;

        /// <summary>
        /// Starts at MAX_BLOCK_SIZE and is changed only by the clamp in Run, so a clamped value
        /// carries over to later Run calls on the same instance.
        /// </summary>
        private                 long            _chunkSize                      = MAX_BLOCK_SIZE;
        /// <summary>
        /// Byte length of the file being sent, set by PutFileByPart and used as the denominator for
        /// every progress fraction.
        /// </summary>
        private                 long            _dataTotal;

        /// <summary>
        /// Retry limit read from settings; PutFileByPart applies it separately to empty-ETag
        /// results and to WebExceptions.
        /// </summary>
        private         readonly int             maxNumberOfRequestTry;
        /// <summary>
        /// Id returned when the upload is initiated; every part request and the final commit send
        /// it back.
        /// </summary>
        private                 string          _uploadId;

        public                  bool            EnableSecureAzureCommunication      { get; set; }

        #region Constructor

        public AzureDataUploader(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            maxNumberOfRequestTry = Properties.Settings.Default.MaxNumberOfRequestTry;
            EnableSecureAzureCommunication = Properties.Settings.Default.EnableSecureAzureCommunication;
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Any exception here, including validation failures and exceeded retry limits, is caught
        /// and reported through OnProcedureAborted rather than thrown to the caller;
        /// OnProcedureFinished is raised only after the commit succeeds.
        /// </summary>
        public void Run(string checksum, string filePath, DataLocations location)
        {
            try
            {
                OnProcedureStarted(EventArgs.Empty);

                var user = this.GetService<CvHomeUser>();
                if (user == null)
                {
                    throw new Exception("No user available.");
                }

                // The progress displayer is optional, so every use of it below is null-checked.
                var progress = this.GetService<IProgressDisplayer>();

                var homeAdmin = this.GetService<CvHomeAdmin>();
                if (homeAdmin == null)
                {
                    throw new Exception("No home service access point available.");
                }

                if(progress != null)
                    progress.Message = "Uploading...";
                // Container name and file name are derived from location and checksum by the
                // static helpers below; the same values are sent again for each part and for the
                // commit.
                var response = homeAdmin.InitiateUploadInThread(user.UserName, user.Password, ConvertToContainerName(location), GetIdentifier(checksum),  CvFileType.Video);
                if (response == null || string.IsNullOrWhiteSpace(response.UploadId))
                {
                    throw new Exception("Failed to initiate video upload. Upload Id is missing.");
                }
                _uploadId = response.UploadId;
                // Keeps the chunk size inside the service's bounds: a response with MinChunkSize
                // 8000000 raises the default to 8000000, while one with MaxChunkSize 1000000
                // lowers it to 1000000.
                if (_chunkSize < response.MinChunkSize)
                {
                    _chunkSize = response.MinChunkSize;
                }
                else if (_chunkSize > response.MaxChunkSize)
                {
                    _chunkSize = response.MaxChunkSize;
                }

                var parts = PutFileByPart(checksum, filePath, location);
                if (parts == null || parts.Length <= 0)
                {
                    throw new Exception("No video is uploaded.");
                }

                if (progress != null)
                    progress.Message = "Waiting for receiver confirmation...";
                // A false result from the service is turned into an exception so that it is
                // reported as an abort.
                if (!CommitPartialDataPut(checksum, parts, location))
                {
                    throw new Exception("Failed to commit video to Cloud.");
                }

                if (progress != null)
                    progress.Message = "Uploaded.";
                OnProcedureFinished(EventArgs.Empty);
            }
            catch (Exception ex)
            {
                var e = new CvEventArgs(null, ex);
                OnProcedureAborted(e);
            }
        }

        #endregion // Public methods

        #region Private methods

        /// <summary>
        /// Progress callback handed to WebRequestUtil.CreateRequest; it reports a fraction from 0
        /// to 1 of the whole file, not of the part. For a part starting at 5242880 with 1000000
        /// bytes sent of a 12000000-byte file, it reports 6242880 / 12000000, about 0.52.
        /// </summary>
        private void RequestDataSent(long initialPosition, long totalDataSent)
        {
            var progress = this.GetService<IProgressDisplayer>();
            var actual = initialPosition + totalDataSent;
            
            var percentage = ((double)actual) / _dataTotal;
            if (progress != null)
                progress.Progress = percentage;
        }

        /// <summary>
        /// Splits the file into consecutive chunks of _chunkSize bytes, the last one shorter, and
        /// uploads them in order with part numbers starting at 1. A 12000000-byte file at the
        /// default size gives parts 1 and 2 of 5242880 bytes and part 3 of 1514240 bytes. Returns
        /// the part numbers with their ETags for the commit.
        /// </summary>
        private Part[] PutFileByPart(string checksum, string filePath, DataLocations location)
        {
            long dataProcessedSize = 0;
            long partialDataPosition = 0;
            var partList = new List<Part>();
            var currentPartId = 1;
            // Empty-ETag results and WebExceptions are counted separately, and neither counter is
            // reset between parts, so each limit applies to the whole file rather than to one
            // part.
            var currentAttempt = 0;
            var encounteredError = 0;

            var fileInfo = new FileInfo(filePath);
            _dataTotal = fileInfo.Length;

            // An empty file would produce no parts, so it is rejected here before any request is
            // made.
            if (_dataTotal <= 0)
            {
                throw new Exception("File might be corrupted due to invalid file size.");
            }

            while (dataProcessedSize < _dataTotal)
            {
                var partDataSize = _dataTotal - dataProcessedSize;
                if (partDataSize > _chunkSize)
                {
                    partDataSize = _chunkSize;
                }

                string eTag;
                do
                {
                    try
                    {
                        // With a limit of 3, tries at counts 0 to 3 go ahead, so after the fourth
                        // empty ETag the next pass throws here. This exception is not a
                        // WebException, so it leaves both the loop and the method.
                        if (currentAttempt > maxNumberOfRequestTry)
                        {
                            throw new Exception("Failed to upload data to cloud.");
                        }
                        eTag = PutPartialFile(checksum, filePath, currentPartId, partialDataPosition, partDataSize, location);
                        // An empty ETag means the part was not confirmed, so the same part is sent
                        // again after three seconds; continue in a do-while(true) re-enters the
                        // loop.
                        if (string.IsNullOrWhiteSpace(eTag))
                        {
                            ++currentAttempt;
                            Thread.Sleep(3000);
                            continue;
                        }
                    }
                    catch (WebException)
                    {
                        // Network failures are retried after a pause until their own count passes
                        // the limit, and the original exception is then rethrown; other exception
                        // types from PutPartialFile are not caught and end the upload at once.
                        ++encounteredError;
                        if (encounteredError > maxNumberOfRequestTry)
                        {
                            throw;
                        }
                        Thread.Sleep(3000);
                        continue;
                    }
                    // Reached only with a non-empty ETag, which is what lets the part be recorded
                    // below.
                    break;
                }
                while (true);

                // Both offsets advance only after a confirmed part, so a retried part resends the
                // same byte range.
                partialDataPosition += partDataSize;
                dataProcessedSize += partDataSize;
                partList.Add(new Part
                                {
                                    ETag = eTag,
                                    PartNumber = currentPartId,
                                });
                ++currentPartId;
            }

            return partList.ToArray();
        }

        /// <summary>
        /// Sends one byte range of the file and returns its ETag with the surrounding quotes
        /// removed. It returns null when the response is missing or outside the 2xx range, and the
        /// caller treats that as a retryable failure; failure details go to the progress message.
        /// </summary>
        private string PutPartialFile(string checksum, string filePath, int partId, long dataPosition, long dataSize, DataLocations location)
        {
            var progress = this.GetService<IProgressDisplayer>();

            var user = this.GetService<CvHomeUser>();
            var homeAdmin = this.GetService<CvHomeAdmin>();
            var proxy = this.GetService<IWebProxy>();

            // The service supplies the URL, HTTP method and headers for this part number and size
            // under the current upload id.
            var putInfo = homeAdmin.GetPartUploadInfoInThread(user.UserName, user.Password, _uploadId, ConvertToContainerName(location), GetIdentifier(checksum), partId, dataSize, CvFileType.Video);
            if (putInfo == null || string.IsNullOrEmpty(putInfo.Url))
            {
                throw new Exception("No put info available.");
            }

            // SortedList.Add throws ArgumentException on a duplicate key, so a repeated header
            // name from the service ends this attempt with an exception.
            var header = new SortedList<string, string>();
            if (putInfo.Headers != null)
            {
                foreach (var h in putInfo.Headers)
                {
                    // Restricted headers such as Host or Content-Length cannot be added directly
                    // to a request's header collection, so they are dropped here.
                    if (WebHeaderCollection.IsRestricted(h.Key))
                    {
                        continue;
                    }
                    header.Add(h.Key, h.Value);
                }
            }

            // Get the updated file data from local resource.
            using (var fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
            {
                // Place the stream position at the correct place for collecting updated data.
                fileStream.Position = dataPosition;

                // The file is opened again and positioned for every attempt, so a retry always
                // rereads the range from dataPosition.
                var request = WebRequestUtil.CreateRequest(proxy, putInfo.HttpMethod, putInfo.Url, header, fileStream, dataSize, RequestDataSent);

                var response = request.GetResponse() as HttpWebResponse;
                if (response != null)
                {
                    response.Close();
                    var responseCode = (int) response.StatusCode;
                    if (responseCode >= 200 && responseCode < 300)
                    {
                        var eTag = response.Headers[HttpResponseHeader.ETag];
                        
                        // Post process that gives out the data transfer progress.
                        var percentage = ((double)(dataPosition + dataSize)) / _dataTotal;
                        if (progress != null)
                            progress.Progress = percentage;

                        // The ETag header value may be quoted; trimming the quotes makes the
                        // committed part list hold the bare tag, and a missing header yields null
                        // and therefore a retry.
                        return eTag?.Trim('"');
                    }
                    else
                    {
                        if (progress != null)
                            progress.Message = string.Format("Unable to put file. Message: {0}", WebResponseUtil.GetResponseMessage(response, true, true, true));
                    }
                }
                else
                {
                    if (progress != null)
                        progress.Message = "File may not be able to upload to the remote server successfully.\r\n" +
                            "In general, confirmation from the remote server will be sent back if the file data is received completely.\r\n" +
                            "Please check if the network is available, or the proxy server cuts the connection during the transfer process.\r\n";
                }
            }

            // Reached after a non-2xx status or when the response is not an HttpWebResponse.
            return null;
        }

        /// <summary>
        /// Sends the upload id with all part numbers and ETags so the service can assemble the
        /// file, and returns the service's success flag.
        /// </summary>
        private bool CommitPartialDataPut(string checksum, Part[] parts, DataLocations location)
        {
            var user = this.GetService<CvHomeUser>();
            var homeAdmin = this.GetService<CvHomeAdmin>();
            return homeAdmin.CompleteUploadInThread(
                        user.UserName,
                        user.Password,
                        _uploadId,
                        ConvertToContainerName(location),
                        GetIdentifier(checksum),
                        parts,
                        CvFileType.Video);
         }

        #endregion // Private methods

        #region Private static methods

        /// <summary>
        /// Maps a location to the container name sent to the service; WMV_300 and any value not
        /// listed fall through to the default.
        /// </summary>
        private static string ConvertToContainerName(DataLocations location)
        {
            switch (location)
            {
                case DataLocations.MP4_240:
                    return "240";
                case DataLocations.MP4_360:
                    return "360";
                case DataLocations.MP4_480:
                    return "480";
                case DataLocations.MP4_720:
                    return "720";
                case DataLocations.MP4_1080:
                    return "1080";
                case DataLocations.WMV_300:
                default:
                    return "wmv-300";
            }
        }

        /// <summary>
        /// Builds the stored file name from the checksum; for example, checksum abc123 gives
        /// CV_abc123.mp4.
        /// </summary>
        private static string GetIdentifier(string checksum)
        {
            return String.Format("CV_{0}.mp4", checksum);
        }

        #endregion // Private static methods
    }
}
