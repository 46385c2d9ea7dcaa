/*
 * Uploads a local file to cloud storage in three steps that go through the CvHomeAdmin service:
 * start a multipart upload, send the file in consecutive parts to per-part URLs the service hands
 * out, then commit the list of part ETags. Run drives the sequence, raises started and finished
 * around it, and turns any exception into a ProcedureAborted event. The upload id and the file
 * length live in fields because the part and commit methods read them after Run and
 * UploadFileByParts set them, so the calls must keep that order.
 */
using ElvaRia.Upload.Components.au.com.elvaria.home;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Properties;
using ElvaRiaPackageUtil;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;

namespace ElvaRia.Upload.Components.Net
{
    public class AzureNonVideoDataUploader : AbstractController
    {
        /// <summary>
        /// Default part size, 5 MiB (5 × 1024 × 1024 bytes); Run clamps it into the range the
        /// server reports.
        /// </summary>
        private const long MAX_BLOCK_SIZE = 5242880;
        /// <summary>
        /// Set by UploadFileByParts and read by UploadPartialFileData for the progress fraction and
        /// error text.
        /// </summary>
        private long _dataTotal;
        /// <summary>
        /// Returned when the upload is started; every part request and the commit carry it.
        /// </summary>
        private string _uploadId;
        private readonly int _maxRetryCount = 1;
        /// <summary>
        /// An instance field, so a value clamped by one Run stays in place for later runs on the
        /// same object.
        /// </summary>
        private long _chunkSize = MAX_BLOCK_SIZE;

        public AzureNonVideoDataUploader(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // This setting bounds both the empty-ETag failures and the WebExceptions tolerated for
            // one file.
            _maxRetryCount = Properties.Settings.Default.MaxNumberOfRequestTry;
        }

        public void Run(string identifier, string filePath, string containerName)
        {
            try
            {
                OnProcedureStarted(EventArgs.Empty);

                CvHomeUser homeUser = this.GetService<CvHomeUser>();
                if (homeUser == null)
                {
                    throw new Exception("No home user is available.");
                }

                IProgressDisplayer progress = this.GetService<IProgressDisplayer>();
                CvHomeAdmin service = this.GetService<CvHomeAdmin>();
                if (service == null)
                {
                    throw new Exception("No service access point is available.");
                }

                if (progress != null)
                {
                    progress.Message = "Uploading...";
                }

                // Initiate upload
                RequestPartUploadResponse response = service.InitiateUploadInThread(homeUser.UserName, homeUser.Password, containerName, identifier, CvFileType.Cvdb);
                // A missing user or service aborts before anything is sent, while the progress
                // displayer is optional and null-checked at each use.
                if (response == null || string.IsNullOrWhiteSpace(response.UploadId))
                {
                    throw new Exception("Failed to initiate upload. Upload Id is missing.");
                }
                else
                {
                    _uploadId = response.UploadId;
                    // Keeps the part size inside the server's bounds, e.g. the 5242880 default
                    // with MinChunkSize 8388608 becomes 8388608; a value already inside the range
                    // is kept.
                    if (_chunkSize < response.MinChunkSize)
                    {
                        _chunkSize = response.MinChunkSize;
                    }
                    else if (_chunkSize > response.MaxChunkSize)
                    {
                        _chunkSize = response.MaxChunkSize;
                    }
                }

                // Upload file by parts
                Part[] etags = UploadFileByParts(identifier, filePath, containerName);
                // An empty list means no part succeeded, so there is nothing to commit.
                if (etags == null || etags.Length == 0)
                {
                    throw new Exception("No data is uploaded.");
                }

                if (progress != null)
                {
                    progress.Message = "Waiting for confirmation from Cloud...";
                }

                // Commit uploaded data
                if (!CommitUploadedData(identifier, etags, containerName))
                {
                    throw new Exception("Failed to commit data to the Cloud.");
                }

                if (progress != null)
                {
                    progress.Message = "Uploaded.";
                }

                OnProcedureFinished(EventArgs.Empty);
            }
            catch (Exception ex)
            {
                // Failures from any step, including WebExceptions rethrown by the part loop, are
                // reported through ProcedureAborted rather than thrown to the caller.
                CvEventArgs e = new CvEventArgs(null, ex);
                OnProcedureAborted(e);
            }
        }

        /// <summary>
        /// Sends the file as consecutive parts of at most _chunkSize bytes, numbered from 1, and
        /// returns their ETags in order. For a 12 MiB file with 5 MiB parts it sends parts 1, 2 and
        /// 3 of 5, 5 and 2 MiB at offsets 0, 5 and 10 MiB.
        /// </summary>
        private Part[] UploadFileByParts(string identifier, string filePath, string containerName)
        {
            long dataPosition = 0;
            long rangeStart = 0;
            int partId = 1;
            // Both counters cover the whole file and are not reset per part, so retries used by
            // one part reduce those left for later parts.
            int numberOfProxyAuthError = 0;
            int numberOfFailedUpload = 0;
            List<Part> etags = new List<Part>();

            FileInfo fileInfo = new FileInfo(filePath);
            _dataTotal = fileInfo.Length;
            // A zero-length file would yield no parts, so it is refused here.
            if (_dataTotal <= 0)
            {
                throw new Exception("File might be corrupted due to invalid file size.");
            }

            do
            {
                long partSize = _dataTotal - dataPosition;
                if (partSize > _chunkSize)
                {
                    partSize = _chunkSize;
                }

                string s;
                while (true)
                {
                    try
                    {
                        // Ensure the number of retrying has not exceeded the maximum allowed number.
                        if (numberOfFailedUpload > _maxRetryCount)
                        {
                            // Failed to upload after many retries. Give up uploading.
                            throw new Exception("Failed to upload data to cloud.");
                        }
                        // A null or blank ETag counts as a failed attempt and the same part is
                        // retried after 3 seconds; with _maxRetryCount 1 the second such result
                        // raises the counter to 2 and the check above throws.
                        s = UploadPartialFileData(identifier, filePath, partId, rangeStart, partSize, containerName); 
                        if (string.IsNullOrWhiteSpace(s))
                        {
                            numberOfFailedUpload++;
                            Thread.Sleep(3000);
                            continue;
                        }
                    }
                    catch (WebException)
                    {
                        // WebExceptions are counted separately: with _maxRetryCount 1 the first is
                        // retried after 3 seconds and the second goes up to Run. Any other
                        // exception is not caught here and ends the upload at once.
                        numberOfProxyAuthError++;

                        // Waiting for 3 seconds before retrying
                        if (numberOfProxyAuthError > _maxRetryCount)
                        {
                            throw;
                        }
                        Thread.Sleep(3000);
                        continue;
                    }

                    break; // No more retry is needed
                }

                // rangeStart and dataPosition advance together; rangeStart becomes the read offset
                // of the next part.
                rangeStart += partSize;
                dataPosition += partSize;
                etags.Add(new Part()
                {
                    ETag = s,
                    PartNumber = partId
                });
                partId++;

            } while (dataPosition < _dataTotal);

            return etags.ToArray();
        }

        /// <summary>
        /// Uploads one part. It asks the service for the URL, HTTP method and headers for this
        /// part, then builds a request over the file stream positioned at the part offset with
        /// dataSize as its length. A 2xx response yields its ETag with quotes trimmed; a missing
        /// response, a non-2xx status or a missing ETag header yields null, which the caller
        /// retries.
        /// </summary>
        private string UploadPartialFileData(string identifier, string filePath, int partId, long dataPosition, long dataSize, string containerName)
        {

            IProgressDisplayer progress = this.GetService<IProgressDisplayer>();
            CvHomeUser homeUser = this.GetService<CvHomeUser>();
            CvHomeAdmin service = this.GetService<CvHomeAdmin>();
            IWebProxy webProxy = this.GetService<IWebProxy>();
            PutPartUploadResponse response = service.GetPartUploadInfoInThread(homeUser.UserName, homeUser.Password, _uploadId, containerName, identifier, partId, dataSize, CvFileType.Cvdb);
            // This plain exception is not a WebException, so the part loop does not retry it.
            if (response == null || string.IsNullOrEmpty(response.Url))
            {
                throw new Exception("No upload info is available.");
            }
            SortedList<string, string> headers = new SortedList<string, string>();
            if (response.Headers != null)
            {
                foreach (Header h in response.Headers)
                {
                    // Headers that WebHeaderCollection restricts, such as Content-Length or Host,
                    // are skipped; a duplicate key would make SortedList.Add throw.
                    if (WebHeaderCollection.IsRestricted(h.Key) == false)
                    {
                        headers.Add(h.Key, h.Value);
                    }
                }
            }
            using (FileStream fs = new FileStream(filePath, FileMode.Open, FileAccess.Read))
            {
                fs.Position = dataPosition;
                string httpMethod = response.HttpMethod;
                string url = response.Url;
                Stream inputDataStream = fs;
                HttpWebRequest request = WebRequestUtil.CreateRequest(webProxy, httpMethod, url, headers, inputDataStream, dataSize);

                HttpWebResponse uploadResponse = request.GetResponse() as HttpWebResponse;
                if (uploadResponse != null)
                {
                    uploadResponse.Close();
                    int statusCode = (int)uploadResponse.StatusCode;
                    if (statusCode >= 200 && statusCode < 300)
                    {
                        string cvEtag = uploadResponse.Headers["ETag"]?.Trim('"');
                        // Fraction of the file sent up to the end of this part, e.g. offset
                        // 5242880 plus 5242880 bytes of a 12582912-byte file gives about 0.83.
                        double progressValue = ((double)(dataPosition + dataSize)) / ((double)_dataTotal);
                        if (progress != null)
                        {
                            progress.Progress = progressValue;
                        }
                        return cvEtag;
                    }
                    else
                    {
                        string messageTemplate = "Unable to upload a part of file. Part ID: {0}; Total file size: {1}; Message: {2}";
                        string message = string.Format(messageTemplate, partId, _dataTotal, WebResponseUtil.GetResponseMessage(uploadResponse, true, true, true));
                        if (progress != null)
                        {
                            progress.Message = message;
                        }
                    }
                }
                else
                {
                    string message = "File may not be uploaded to the cloud successfully.\r\n" +
                        "In general, a confirmation from the remote server should be sent back if the file data is received completely.\r\n" +
                        "Please check if the network connectivity is available as the proxy server may cut the connection during the data upload process.\r\n";
                    if (progress != null)
                    {
                        progress.Message = message;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Sends the upload id and the ordered part numbers and ETags to the service and returns
        /// its yes-or-no result.
        /// </summary>
        private bool CommitUploadedData(string identifier, Part[] parts, string containerName)
        {
            CvHomeUser homeUser = this.GetService<CvHomeUser>();
            CvHomeAdmin service = this.GetService<CvHomeAdmin>();
            return service.CompleteUploadInThread(homeUser.UserName, homeUser.Password, _uploadId, containerName, identifier, parts, CvFileType.Cvdb);
        }
    }
}
