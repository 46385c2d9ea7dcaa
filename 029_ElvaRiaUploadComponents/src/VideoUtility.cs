/*
 * Media helpers for the upload component. Duration and frame-size queries try an ffprobe reader
 * first and fall back to CvCalculator. The validation methods compare a local file's size and
 * duration with the values stored on a Chapter or Audio record, within fixed tolerances. Most
 * public methods catch exceptions, log them through LoggerManager<CvLogger> with a fixed Guid tag,
 * and return a neutral value such as 0, Size.Empty, false, null, Error or ".mp4". The remaining
 * helpers parse download links, filter audio extensions and build URIs with certain query keys
 * dropped.
 */
namespace ElvaRia.Upload.Components {
    using ElvaRiaPackageUtil;
    using static ElvaRiaPackageUtil.ClkPackage;
    using ElvaRiaPackageUtil.Log;
    using System;
    using System.Drawing;
    using System.Globalization;
    using System.IO;
    using System.Threading;
    using System.Collections.Generic;
    using ElvaRia.Upload.Components.Controller.FFProbe;
    using ElvaRia.Upload.Components.Net.Download;
    using ElvaRia.Upload.Components.Extensions;
    using System.Linq;

    public static class VideoUtility {
        /// <summary>
        /// Number of attempts used when no retry is requested. It is a mutable static, so changing
        /// it affects every caller.
        /// </summary>
        private static int NUMBER_OF_RETRY = 1;
        private const int DELAY_ON_RETRY = 2000; //2 seconds
        /// <summary>
        /// Byte tolerance on each side of the stored size; for Size 1,000,000 the accepted range is
        /// 997,952 to 1,002,048.
        /// </summary>
        private const long FILE_SIZE_TOLERANCE = 2 * 1024; // 2KB
        /// <summary>
        /// Tolerance in seconds on each side; for a stored Time of 120, a rounded duration of 118
        /// to 122 is accepted.
        /// </summary>
        private const int VIDEO_DURATION_TOLERANCE = 2; // 2 seconds
        /// <summary>
        /// Lower-case extensions that include the leading dot; GetUnSupportedAudioTypes lower-cases
        /// its input before comparing against these.
        /// </summary>
        private static string[] SUPPORTED_AUDIO_TYPES = { ".mp3", ".m4a" };

        /// <summary>
        /// Keys passed to DropQueryItems when GetUriWithoutQuery builds a URI.
        /// </summary>
        private static readonly List<string> HttpQueryKeys = new List<string> { "Expires", "Signature", "Key-Pair-Id" };

        /// <summary>
        /// Get video's duration.
        /// </summary>
        /// <param name="videoFilePath">Video file path</param>
        /// <param name="retryRequired">Whether or not retry on failure</param>
        /// <returns>Duration in seconds. If the value cannot be determined, zero will be returned.</returns>
        public static double GetVideoDuration(string videoFilePath, bool retryRequired = false) {
            double videoDuration = 0;
            try {
                if (string.IsNullOrEmpty(videoFilePath)) {
                    return videoDuration;
                }

                // Without retry, NUMBER_OF_RETRY attempts are made (one as initialised). With
                // retry, five attempts are made with DELAY_ON_RETRY between them, so a file that
                // never yields a duration blocks the thread for about 8 seconds.
                int numberOfRetry = VideoUtility.NUMBER_OF_RETRY;
                if (retryRequired) {
                    numberOfRetry = 5;
                }

                for (int i = 1; i <= numberOfRetry; i++ ){
                    videoDuration = VideoUtility.GetMediaDuration(videoFilePath, true);
                    if (videoDuration > 0) {
                        break;
                    }
                    // There is no sleep after the final attempt.
                    if (videoDuration <= 0 && i < numberOfRetry) {
                        Thread.Sleep(VideoUtility.DELAY_ON_RETRY);
                    }
                }

            }
            catch (Exception ex) {
                // An exception ends the attempts. The value returned is then 0, or the
                // non-positive result of an earlier attempt.
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Unable to retrieve video duration for a file at {0}", videoFilePath), "{9513C540-DC25-4872-861D-77CF3CE99670}");
            }

            return videoDuration;
        }

        /// <summary>
        /// Get audio's duration.
        /// </summary>
        /// <param name="audioFilePath">Audio file path</param>
        /// <param name="retryRequired">Whether or not retry on failure</param>
        /// <returns>Duration in seconds. If the value cannot be determined, zero will be returned.</returns>
        public static double GetAudioDuration(string audioFilePath, bool retryRequired = false) {
            double audioDuration = 0;
            try {
                if (string.IsNullOrEmpty(audioFilePath)) {
                    return audioDuration;
                }
                int numberOfRetry = VideoUtility.NUMBER_OF_RETRY;
                if (retryRequired) {
                    numberOfRetry = 5;
                }

                for (int i = 1; i <= numberOfRetry; i++) {
                    // Same attempt and delay rules as GetVideoDuration, except that the fallback
                    // in GetMediaDuration uses the audio calculation.
                    audioDuration = VideoUtility.GetMediaDuration(audioFilePath, false);
                    if (audioDuration > 0) {
                        break;
                    }
                    if (audioDuration <= 0 && i < numberOfRetry) {
                        Thread.Sleep(VideoUtility.DELAY_ON_RETRY);
                    }
                }
            }
            catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Unable to retrieve the audio duration for the file: {0}", audioFilePath), "{5887E2FF-E4BA-4261-9111-96108C05BE0E}");
            }

            return audioDuration;
        }

        /// <summary>
        /// Shared by both duration queries. The ffprobe format duration is tried first;
        /// CvCalculator is used when that gives nothing positive. isVideo only chooses which
        /// calculator method the fallback calls. Exceptions are not caught here and reach the
        /// caller's catch.
        /// </summary>
        private static double GetMediaDuration(string mediaFilePath, bool isVideo) {
            double mediaDuration = 0;
            // The path must be absolute; a relative path makes the Uri constructor throw
            // UriFormatException.
            var uri = new Uri(mediaFilePath);
            IFfProbeMediaReader _reader = new FfProbeMediaReader(null);
            if (_reader != null && _reader.CanRead(uri)) {
                FfProbeResult result = _reader.Read(uri);
                if (result != null && result.format != null) {
                    // Parsed with the invariant culture, so "12.5" means twelve and a half seconds
                    // whatever the locale. A failed parse leaves mediaDuration at 0.
                    Double.TryParse(result.format.duration, NumberStyles.Float, CultureInfo.InvariantCulture, out mediaDuration);
                }
            }

            if (mediaDuration <= 0) {
                // A new calculator is created and disposed for each fallback.
                using (CvCalculator cvCalculator = new CvCalculator()) {
                    mediaDuration = isVideo ? cvCalculator.CalculateVideoDuration(mediaFilePath) : cvCalculator.CalculateAudioDuration(mediaFilePath);
                }
            }

            return mediaDuration;
        }

        /// <summary>
        /// Get video's height and width.
        /// </summary>
        /// <param name="videoFilePath">Video file path</param>
        /// <returns>Size of the video.</returns>
        public static System.Drawing.Size GetVideoFrameSize(string videoFilePath) {
            // Size.Empty (0×0) is returned when the path is empty, when neither source yields a
            // size, or when an exception is caught.
            System.Drawing.Size videoFrameSize = System.Drawing.Size.Empty;
            IFfProbeMediaReader _reader = null;

            try {
                if (string.IsNullOrEmpty(videoFilePath)) {
                    return videoFrameSize;
                }

                var uri = new Uri(videoFilePath);
                _reader = new FfProbeMediaReader(null);
                if (_reader != null && _reader.CanRead(uri)) {
                    // Only stream data is requested. The first stream whose codec_type is "video",
                    // in any letter case, supplies the size; files with no such stream fall
                    // through to the calculator.
                    FfProbeResult result = _reader.Read(uri, FfProbeResultContents.Streams);
                    if (result != null && result.streams != null) {
                        var videoStream =
                            result.streams.Where(s => string.Compare(s.codec_type, "video", true) == 0).FirstOrDefault();
                        if (videoStream != null) {
                            videoFrameSize.Height = videoStream.height;
                            videoFrameSize.Width = videoStream.width;
                        }
                    }
                }

                // A stream that reports a width but zero height still triggers the fallback, and
                // the calculator's result replaces the ffprobe one.
                if (videoFrameSize == Size.Empty || videoFrameSize.Height <= 0) {
                    using (CvCalculator cvCalculator = new CvCalculator()) {
                        // Obtain video dimension from video file if FfProbe doesn't work well
                        videoFrameSize = cvCalculator.CalculateVideoFrameSize(videoFilePath);
                    }
                }
            }
            catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Unable to retrieve the video frame size for the file: {0}", videoFilePath), "{21D1B8D2-E21C-4AC1-AC60-EB486A0A2784}");
            }

            return videoFrameSize;
        }

        /// <summary>
        /// Detect if the video is encoded with H.264 and wrapped in an MP4 container
        /// </summary>
        /// <param name="videoFilePath">Video file path</param>
        /// <returns>True if the video is encoded with H.264 and wrapped in an MP4 container</returns>
        public static bool IsH264MP4Video(string videoFilePath) {
            bool isH264MP4 = false;
            try {
                if (string.IsNullOrEmpty(videoFilePath)) {
                    return false;
                }

                // MP4 container
                if (string.Compare(Path.GetExtension(videoFilePath), ".mp4", true) != 0) {
                    return false;
                }

                var uri = new Uri(videoFilePath);
                IFfProbeMediaReader _reader = new FfProbeMediaReader(null);
                if (_reader != null && _reader.CanRead(uri)) {
                    FfProbeResult result = _reader.Read(uri, FfProbeResultContents.Streams);
                    if (result != null && result.streams != null) {
                        var videoStream =
                            result.streams.Where(s => string.Compare(s.codec_type, "video", true) == 0).FirstOrDefault();
                        if (videoStream != null) {
                            // Either the codec name "h264" or the codec tag "avc1" is enough, and
                            // only the first video stream is examined.
                            if (string.Compare(videoStream.codec_name, "h264", true) == 0 ||
                                string.Compare(videoStream.codec_tag_string, "avc1", true) == 0) {
                                isH264MP4 = true;
                            }
                        }
                    }
                }
            }
            catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Unable to determine the video codec for the file: {0}", videoFilePath), "{3D79C004-36AF-422B-A91C-7C6C04637EED}");
            }

            return isH264MP4;
        }

        /// <summary>
        /// Reads the resolution and the chapter checksum from fixed positions around the link's
        /// last slash; the link itself is stored unchanged.
        /// </summary>
        public static OnlineVideoFile ParseVideoDownloadLink(string downloadLink) {
            try
            {
                if (string.IsNullOrWhiteSpace(downloadLink))
                {
                    return null;
                }

                int ix = downloadLink.LastIndexOf("/");
                // For a link ending in "/720/abc" followed by 32 characters, resolution is "720"
                // and the checksum is those 32 characters, because the three characters just after
                // the slash are skipped.
                string resolution = downloadLink.Substring(ix - 3, 3);
                // Characters after the 32 are ignored. A link with no slash, or one too short
                // around it, makes Substring throw ArgumentOutOfRangeException, which is logged
                // and turns into null.
                string checksum = downloadLink.Substring(ix + 4, 32);

                return new OnlineVideoFile()
                {
                    DownloadLink = downloadLink,
                    Resolution = resolution,
                    ChapterChecksum = checksum
                };
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, 
                    string.Format("Unable to parse the online video download link: {0}", downloadLink),
                    "{1A04B695-E67D-4058-A119-BA6CF134A614}");
            }

            return null;
        }

        /// <summary>
        /// Validate the specified video.
        /// </summary>
        /// <param name="chapter">Chapter to be validate.</param>
        /// <param name="decryptedChapterFilePath">Decrypted chapter/video file path.</param>
        /// <returns>Enumerator representing the result.</returns>
        public static VideoValidationStatus ValidateVideo(Chapter chapter, string decryptedChapterFilePath) {
            // Error is the result for bad input and for any exception, including a missing file
            // when FileInfo.Length is read.
            VideoValidationStatus vvr = VideoValidationStatus.Error;
            try {
                if (chapter == null || string.IsNullOrWhiteSpace(decryptedChapterFilePath)) {
                    LoggerManager<CvLogger>.RecordMessage(null, @"Invalid input data.", "{7F965226-BECF-4314-8130-5EB98EF5BF18}");
                    return vvr;
                }

                FileInfo fileInfo = new FileInfo(decryptedChapterFilePath);

                // Size is checked first; a size mismatch returns without probing the duration.
                if (fileInfo.Length >= (chapter.Size - FILE_SIZE_TOLERANCE) && fileInfo.Length <= (chapter.Size + FILE_SIZE_TOLERANCE)) {
                    // This is a single attempt with no retry. Convert.ToInt32 rounds to the
                    // nearest value with ties to even, so 120.5 becomes 120 and 121.5 becomes 122.
                    // An unreadable duration comes back as 0 and fails unless Time is 2 or less.
                    int actualVideoDuration = Convert.ToInt32(VideoUtility.GetVideoDuration(decryptedChapterFilePath));
                    if (actualVideoDuration >= (chapter.Time - VIDEO_DURATION_TOLERANCE) &&
                        actualVideoDuration <= (chapter.Time + VIDEO_DURATION_TOLERANCE)) {
                        vvr = VideoValidationStatus.NoError;
                    }
                    else {
                        LoggerManager<CvLogger>.RecordMessage(null, string.Format(@"The actual video duration does not match the video duration in database. Actual Video Duration: {0} seconds; Video Duration in database: {1} seconds.", actualVideoDuration, chapter.Time), "{B951FD8C-F5E6-4223-97A8-3A2B8BA6B154}");
                        vvr = VideoValidationStatus.MismatchedVideoDuration;
                    }
                }
                else {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format(@"The actual file size does not match the file size in database. Actual File Size: {0} bytes; File Size in database: {1} bytes.", fileInfo.Length, chapter.Size), "{AB666D64-7C09-421A-B5DA-C672B96947B5}");
                    vvr = VideoValidationStatus.MismatchedFileSize;
                }
            }
            catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Unable to validate the video", "{DC43479B-3EAB-4177-A956-DF5BD639A80E}");
            }

            return vvr;
        }

        /// <summary>
        /// Validate the specified audio.
        /// </summary>
        /// <param name="chapter">Audio to be validate.</param>
        /// <param name="decryptedChapterFilePath">Decrypted audio file path.</param>
        /// <returns>Enumerator representing the result.</returns>
        public static VideoValidationStatus ValidateAudio(Audio chapter, string decryptedChapterFilePath) {
            VideoValidationStatus vvr = VideoValidationStatus.Error;
            try {
                if (chapter == null || string.IsNullOrWhiteSpace(decryptedChapterFilePath)) {
                    LoggerManager<CvLogger>.RecordMessage(null, @"Invalid input data.", "{5425B019-838A-4561-B580-F6611900CC7B}");
                    return vvr;
                }
                FileInfo fileInfo = new FileInfo(decryptedChapterFilePath);

                if (fileInfo.Length >= (chapter.Size - FILE_SIZE_TOLERANCE) && fileInfo.Length <= (chapter.Size + FILE_SIZE_TOLERANCE)) {
                    // Mirrors ValidateVideo but probes an audio duration. A duration mismatch is
                    // still reported as MismatchedVideoDuration.
                    int actualVideoDuration = Convert.ToInt32(VideoUtility.GetAudioDuration(decryptedChapterFilePath));
                    if (actualVideoDuration >= (chapter.Time - VIDEO_DURATION_TOLERANCE) &&
                        actualVideoDuration <= (chapter.Time + VIDEO_DURATION_TOLERANCE)) {
                        vvr = VideoValidationStatus.NoError;
                    }
                    else {
                        LoggerManager<CvLogger>.RecordMessage(null, string.Format(@"The actual audio duration does not match the audio duration in database. Actual Audio Duration: {0} seconds; Audio Duration in database: {1} seconds.", actualVideoDuration, chapter.Time), "{29AB9E92-5F21-4EA9-935C-C6E58ACB5B93}");
                        vvr = VideoValidationStatus.MismatchedVideoDuration;
                    }
                }
                else {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format(@"The actual file size does not match the file size in database. Actual File Size: {0} bytes; File Size in database: {1} bytes.", fileInfo.Length, chapter.Size), "{1994072F-2175-45A5-A32E-5109BF35B60D}");
                    vvr = VideoValidationStatus.MismatchedFileSize;
                }
            }
            catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Unable to validate the audio. Audio Chapter ID: {0}", chapter?.ID), "{E379A52A-FDE1-4B26-806C-85A51572B42E}");
            }

            return vvr;
        }

        /// <summary>
        /// Validate video file size.
        /// </summary>
        /// <param name="chapter">Chapter to be validate.</param>
        /// <returns>Enumerator representing the result.</returns>
        public static VideoValidationStatus ValidateVideoFileSize(Chapter chapter) {
            VideoValidationStatus vvr = VideoValidationStatus.Error;
            try {
                // Checks only the file at chapter.Path against chapter.Size, with no duration
                // probe; a null chapter or a blank path returns Error.
                if (string.IsNullOrWhiteSpace(chapter?.Path)) {
                    LoggerManager<CvLogger>.RecordMessage(null, @"Invalid input data.", "{E38872E6-290C-4DB6-A529-07D0559A4CFA}");
                    return vvr;
                }

                FileInfo fileInfo = new FileInfo(chapter.Path);

                if (fileInfo.Length >= (chapter.Size - FILE_SIZE_TOLERANCE) && fileInfo.Length <= (chapter.Size + FILE_SIZE_TOLERANCE)) {
                    vvr = VideoValidationStatus.NoError;
                }
                else {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format(@"The actual file size does not match the file size in database. Actual File Size: {0} bytes; File Size in database: {1} bytes", fileInfo.Length, chapter.Size), "{5E781BBA-2FD6-4D90-90A0-82F668C806DD}");
                    vvr = VideoValidationStatus.MismatchedFileSize;
                }
            }
            catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Unable to validate the video file size", "{193FF96D-7483-48C9-A9F7-D31D8582A391}");
            }

            return vvr;
        }

        /// <summary>
        /// Validate video duration.
        /// </summary>
        /// <param name="durationFromDatabase">Video duration stored in the database.</param>
        /// <param name="decryptedVideoFile">Decrypted video file path.</param>
        /// <returns>Enumerator representing the result.</returns>
        public static VideoValidationStatus ValidateVideoDuration(int durationFromDatabase, string decryptedVideoFile) {
            VideoValidationStatus vvr = VideoValidationStatus.Error;
            try {
                if (string.IsNullOrEmpty(decryptedVideoFile)) {
                    LoggerManager<CvLogger>.RecordMessage(null, @"Invalid video file path.", "{6D31B436-6C7D-45E5-B271-B94D78FEC650}");
                    return vvr;
                }

                // Compares the supplied duration with one single-attempt probe, using the same ±2
                // second window and rounding as ValidateVideo.
                int actualVideoDuration = Convert.ToInt32(VideoUtility.GetVideoDuration(decryptedVideoFile));
                if (actualVideoDuration >= (durationFromDatabase - VIDEO_DURATION_TOLERANCE) &&
                        actualVideoDuration <= (durationFromDatabase + VIDEO_DURATION_TOLERANCE)) {
                    vvr = VideoValidationStatus.NoError;
                }
                else {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format(@"The actual video duration does not match the video duration in database. Actual Video Duration: {0} seconds; Video Duration in database: {1} seconds", actualVideoDuration, durationFromDatabase), "{EED1BE4A-4659-40CA-9CE4-BC93EF3E7A02}");
                    vvr = VideoValidationStatus.MismatchedVideoDuration;
                }
            }
            catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Unable to validate the video duration.", "{CFC520F7-B27C-4A99-B89C-FD72E97AF752}");
            }

            return vvr;
        }

        public static List<string> GetSupportedAudioTypes()
        {
            // Returns a new list, so callers can change it without affecting
            // SUPPORTED_AUDIO_TYPES.
            return SUPPORTED_AUDIO_TYPES.ToList();
        }

        public static List<string>  GetUnSupportedAudioTypes(List<string> audioExtensions)
        {
            // Extensions must include the dot and are lower-cased first, so ".MP3" counts as
            // supported while "mp3" is reported unsupported. Nothing is caught here, so a null
            // list or element throws.
            return
                audioExtensions.Where(
                    ae => !SUPPORTED_AUDIO_TYPES.Contains(ae.ToLower())
                    ).ToList();
        }

        public static string GetVideoFileExtension(string url)
        {
            // Falls back to ".mp4" when the URL is blank, is not absolute, or yields an extension
            // longer than five characters including the dot. For a blank URL, GetUriWithoutQuery
            // throws and the exception is logged.
            const string videoDefaultExtension = ".mp4";
            var maxLength = 5;
            try
            {
                var uri = GetUriWithoutQuery(url);
                if (uri == null)
                {
                    return videoDefaultExtension;
                }
                // Taken from the path part only. A path without an extension gives an empty
                // string, which is returned as is.
                var ext = Path.GetExtension(uri.AbsolutePath);

                //eg. [.gz]?e4b24de24e187762f2553bf2e2649a4430b4e4d4&Expire... => .gz? 
                return  ext.Length > maxLength ? videoDefaultExtension : ext;

            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex,
                 String.Format("Failed to parse video file extension with Url {0}", url),
                 "{D781A476-81D9-471B-864B-A0E270E4DF4D}");
            }

            return videoDefaultExtension;
        }

        public static Uri GetUriWithoutQuery(string url)
        {
            // This throw happens before the try, so it reaches the caller instead of being logged.
            if (string.IsNullOrWhiteSpace(url))
            {
                throw new Exception("Url cannot be null");

            }

            try
            {
                Uri uri;
                // A relative or malformed URL returns null without logging.
                if (!Uri.TryCreate(url, UriKind.Absolute, out uri))
                {
                    return null;
                }
                // Any exception from DropQueryItems is logged, and null is returned.
                return uri.DropQueryItems(HttpQueryKeys);

            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex,
                    String.Format("Failed to remove query items for Url {0}", url),
                    "{7B5BAAC3-F6E7-4ECE-A75E-6967A06C6BDA}");
            }

            return null;
        }

    }
}
