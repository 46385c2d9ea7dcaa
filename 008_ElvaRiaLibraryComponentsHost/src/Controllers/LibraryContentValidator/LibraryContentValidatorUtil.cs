/*
 * Decides where a chapter's video data can be found and whether copies agree, across three
 * sources: a local cache server, cloud storage reached through two APIs, and a binary endpoint. A
 * fixed ascending list of MP4 locations, 240 to 1080, is walked from a starting point that the
 * recorded video height picks. Each source is probed over HTTP for existence and size, and
 * existing media can be read by an ffprobe reader. The ffprobe results are then compared for
 * duration, resolution and codec. Outcomes go to a deletion reporter, and any failure there
 * becomes false rather than an exception.
 */
namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator
{
    using ElvaRia.Data.Local;
    using ElvaRia.Library.Api.Client;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Controller.Database;
    using ElvaRia.Upload.Components.Controller.FFProbe;
    using ElvaRia.Upload.Components.Conversion;
    using ElvaRia.Upload.Components.Data;
    using ElvaRia.Upload.Components.Net;
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Text.RegularExpressions;

    /// <summary>
    /// All state is static: the server version table, the location list with its name map, and the
    /// duration tolerance read once from settings. Every method shares them, and none of them
    /// change after type initialization.
    /// </summary>
    internal static class LibraryContentValidatorUtil
    {
        /// <summary>
        /// One accepted server identity. A Server header matches when company and application are
        /// equal ignoring case and its version is at least MinimumVersion.
        /// </summary>
        class ServerVersion
        {
            public string Company;
            public string Application;
            public Version MinimumVersion;
        }

        const string SERVER_PATTERN = @"(?<company>[\w]+)-(?<application>[\w\d]+)/(?<version>[\d.]+)";

        /// <summary>
        /// Only these two company/application pairs count as an up-to-date cache server. Any other
        /// product, or a lower version, leaves IsLocalCacheServerUpToDate returning false.
        /// </summary>
        static List<ServerVersion> serverVersions = new List<ServerVersion>()
        {
            new ServerVersion() { Company = "ElvaRia", Application = "ElvaRiaServerService", MinimumVersion = new Version(4, 0, 0, 6) },
            new ServerVersion() { Company = "ElvaRia", Application = "ElvaRiaBinaryContentRemoval", MinimumVersion = new Version(1, 0, 0, 0) },
        };

        /// <summary>
        /// The order matters: index 0 is the lowest resolution. The Get*Locations iterators slice
        /// this list by index around the location the resolver calculates.
        /// </summary>
        static List<DataLocations> locations = new List<DataLocations>() { DataLocations.MP4_240, DataLocations.MP4_360, DataLocations.MP4_480, DataLocations.MP4_720, DataLocations.MP4_1080 };
        /// <summary>
        /// Gives the resolution text used in cache media file names. A location missing from this
        /// map makes GetLocalCacheUri throw KeyNotFoundException.
        /// </summary>
        static Dictionary<DataLocations, string> locationNames = new Dictionary<DataLocations, string>()
        {
            { DataLocations.MP4_240, "240" },
            { DataLocations.MP4_360, "360" },
            { DataLocations.MP4_480, "480" },
            { DataLocations.MP4_720, "720" },
            { DataLocations.MP4_1080, "1080" },
        };
        /// <summary>
        /// Maximum gap, in milliseconds, that IsCloseDuration still treats as the same duration. It
        /// is read once when the type is initialized.
        /// </summary>
        static int durationDeviationMillisec = ElvaRia.Library.Components.Host.Properties.Settings.Default.VideoStreamDurationDeviationMilliseconds;

        /// <summary>
        /// Sends a HEAD request for a sample media URI and checks each Server header value against
        /// the version table. The method returns true on the first value that passes and false in
        /// every other case, including exceptions.
        /// </summary>
        public static bool IsLocalCacheServerUpToDate(IWebProxy proxy, string address)
        {
            // The sample is built by GetLocalCacheUri for the 240 location. Only the Server header
            // of the response is inspected, never the body or the status.
            Uri sample = GetSampleUri(address);

            try
            {
                HttpWebRequest request = WebRequestUtil.CreateRequest(sample.AbsoluteUri, "HEAD", proxy);
                HttpWebResponse response = null;
                try
                {
                    // GetResponse throws WebException for error statuses such as 404. The response
                    // carried by that exception still holds the Server header, so the check goes
                    // on with it.
                    response = request.GetResponse() as HttpWebResponse;
                }
                catch (WebException exception)
                {
                    response = exception.Response as HttpWebResponse;
                }

                if (response != null)
                {
                    WebHeaderCollection headers = response.Headers;
                    // HTTP header names are case-insensitive, so the key is looked up ignoring
                    // case and then used to fetch the values.
                    string serverHeaderKey = headers.AllKeys.FirstOrDefault(h => string.Compare(h, "Server", true) == 0);
                    if (!string.IsNullOrEmpty(serverHeaderKey))
                    {
                        string[] values = headers.GetValues(serverHeaderKey);
                        if (values != null)
                        {
                            Regex regex = new Regex(SERVER_PATTERN);
                            foreach(string value in values)
                            {
                                Match match = regex.Match(value);
                                if (match.Success)
                                {
                                    string company = match.Groups["company"].Value;
                                    string application = match.Groups["application"].Value;
                                    string version = match.Groups["version"].Value;

                                    // Version needs at least two components. A captured value like
                                    // "4" or "4..1" throws here, and the outer catch turns that
                                    // into false.
                                    Version versionObj = new Version(version);
                                    if (IsUpToDate(serverVersions, company, application, versionObj))
                                    {
                                        return true;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch
            {
            }

            return false;
        }

        static bool IsUpToDate(List<ServerVersion> serverVersions, string company, string application, Version version)
        {
            foreach(var item in serverVersions)
            {
                if (string.Compare(company, item.Company, true) == 0 &&
                    string.Compare(application, item.Application, true) == 0 &&
                    version >= item.MinimumVersion)
                {
                    return true;
                }
            }

            return false;
        }

        public static Uri GetAzureUriHomeApi(CvHomeAdmin svcHome, CvHomeUser user, string checksum, DataLocations location)
        {
            var startOffset = 0;
            var length = 1024 * 1024;
            var countryAgnostic = false;
            var putInfo = svcHome.GetPartialDataPutInfoToAzureInThread(user.UserName, user.Password, location, checksum, startOffset, length, countryAgnostic);
            string url = putInfo.Url;
            Uri urlUri = new Uri(url);
            // Authority omits a default port, so the rebuilt URL keeps only scheme, host, any
            // explicit port and path.
            string noParamUrl = string.Format("{0}{1}{2}{3}", urlUri.Scheme, Uri.SchemeDelimiter, urlUri.Authority, urlUri.AbsolutePath);
            return new Uri(noParamUrl);
        }

        /// <summary>
        /// Resolves the chapter's URL for one location through the web player metadata. It returns
        /// null when the tracking code is empty, when there is no video or chapter list, when no
        /// chapter matches the checksum ignoring case, or when the chapter lacks that resolution.
        /// </summary>
        public static Uri GetAzureUriWebPlayerApi(IWebplayerApiClient webplayerApiClient, int chapterId, string checksum, DataLocations location, string trackingCode)
        {
            if (string.IsNullOrEmpty(trackingCode))
            {
                return null;
            }

            Video video = webplayerApiClient.GetVideoMetadataByTrackingCode(trackingCode);
            if (video == null || video.Chapters == null)
            {
                return null;
            }

            Chapter chapter = video.Chapters.Where(c => String.Compare(c.CheckSum, checksum, true) == 0).FirstOrDefault();
            if (chapter == null)
            {
                return null;
            }

            Uri uri = null;
            // Each case uses the URL only when its Has flag is set. TryCreate leaves uri null for
            // a relative or malformed URL, and any location outside these five also yields null.
            switch(location)
            {
                case DataLocations.MP4_240:
                    if (chapter.Has240p)
                    {
                        Uri.TryCreate(chapter.Url240p, UriKind.Absolute, out uri);
                    }
                    break;
                case DataLocations.MP4_360:
                    if (chapter.Has360p)
                    {
                        Uri.TryCreate(chapter.Url360p, UriKind.Absolute, out uri);
                    }
                    break;
                case DataLocations.MP4_480:
                    if (chapter.Has480p)
                    {
                        Uri.TryCreate(chapter.Url480p, UriKind.Absolute, out uri);
                    }
                    break;
                case DataLocations.MP4_720:
                    if (chapter.Has720p)
                    {
                        Uri.TryCreate(chapter.Url720p, UriKind.Absolute, out uri);
                    }
                    break;
                case DataLocations.MP4_1080:
                    if (chapter.Has1080p)
                    {
                        Uri.TryCreate(chapter.Url1080p, UriKind.Absolute, out uri);
                    }
                    break;
            }
            return uri;
        }

        /// <summary>
        /// Walks locations upward from the calculated one and returns the first cache file that
        /// exists with a non-zero length. The result holds its full path and the location. It
        /// returns null when nothing matches or the iterator is empty.
        /// </summary>
        public static LocationCacheResult GetLocalCacheFile(VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver, 
            string localCacheRootDirPath, int chapterId, string checksum, string extension)
        {
            IEnumerable<DataLocations> locationEnumerator = GetEqualToGreaterLocations(videoInfoMgr, resolutionResolver, chapterId, checksum, extension);
            foreach (DataLocations location in locationEnumerator)
            {
                string filePath = FilePathFinder.GetCachedFilePath(localCacheRootDirPath, checksum, location);
                FileInfo fileInfo = new FileInfo(filePath);
                if (fileInfo.Exists && fileInfo.Length > 0)
                {
                    var result = new LocationCacheResult()
                    {
                        fileExists = true,
                        filePath = fileInfo.FullName,
                        location = location,
                    };
                    return result;
                }
            }

            return null;
        }

        public static Uri GetBinaryUri(string address, int chapterId, string extension)
        {
            string binaryUrl = string.Format("{0}/{1}/{2}{3}", address, "binary", chapterId, extension);
            return new Uri(binaryUrl);
        }

        /// <summary>
        /// For checksum "ABC" at MP4_720 this yields "{address}/media/CV_ABC_mp4_720.mp4" with the
        /// fixed route query appended. Address is used as given, so a trailing slash produces a
        /// double slash.
        /// </summary>
        static Uri GetLocalCacheUri(string address, string checksum, DataLocations location)
        {
            string resolution = locationNames[location];
            string mediaUrl = string.Format("{0}/{1}/CV_{2}_mp4_{3}.mp4?route=A46F45F47B37415F9D321F2D34D85642", address, "media", checksum, resolution);
            return new Uri(mediaUrl);
        }

        static Uri GetSampleUri(string address)
        {
            // Uses Guid.Empty's uppercase text as the checksum.
            return GetLocalCacheUri(address, Guid.Empty.ToUpper(), DataLocations.MP4_240);
        }

        /// <summary>
        /// Reads the flag from a fresh CvHomeUser, which is disposed before the method returns.
        /// </summary>
        public static bool IsLocalCacheEnabled()
        {
            using (CvHomeUser user = new CvHomeUser())
            {
                if (user.IsLocalCacheEnabled)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// A lazy iterator: the video info lookup runs only when enumeration starts. A null
        /// checksum, missing video info or a height of 0 or less yields nothing. With a calculated
        /// location of 480 it yields 480, 720 and 1080.
        /// </summary>
        public static IEnumerable<DataLocations> GetEqualToGreaterLocations(VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver,
            int chapterId, string checksum, string extension)
        {
            if (checksum != null)
            {
                var videoInfo = videoInfoMgr.GetVideoFileInfo(checksum);
                if (videoInfo != null)
                {
                    int resolution = videoInfo.Height;

                    if (resolution > 0)
                    {
                        DataLocations calculatedLocation = resolutionResolver.GetHighestQualityLocation(resolution, extension);

                        // Starts at the resolver's location, so locations below the video's own
                        // quality are never offered.
                        int startIndex = locations.IndexOf(calculatedLocation);
                        int count = locations.Count;
                        for (int index = startIndex; index < count; index++)
                        {
                            DataLocations location = locations[index];
                            yield return location;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Yields the same set as GetEqualToGreaterLocations but from highest to lowest. For 480
        /// that is 1080, 720, 480. If the calculated location is not in the list, IndexOf gives -1
        /// and the loop yields every location.
        /// </summary>
        public static IEnumerable<DataLocations> GetGreaterToEqualLocations(VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver,
            int chapterId, string checksum, string extension)
        {
            if (checksum != null)
            {
                var videoInfo = videoInfoMgr.GetVideoFileInfo(checksum);
                if (videoInfo != null)
                {
                    int resolution = videoInfo.Height;

                    if (resolution > 0)
                    {
                        DataLocations calculatedLocation = resolutionResolver.GetHighestQualityLocation(resolution, extension);

                        int endIndex = locations.IndexOf(calculatedLocation);
                        int count = locations.Count;

                        for (int index = count - 1; index >= endIndex; index--)
                        {
                            DataLocations location = locations[index];
                            yield return location;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Yields only the locations strictly below the calculated one, lowest first. For 480 that
        /// is 240 and 360. An index of 0, or a location not in the list (-1), yields nothing.
        /// </summary>
        public static IEnumerable<DataLocations> GetLowerLocations(VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver,
            int chapterId, string checksum, string extension)
        {
            if (checksum != null)
            {
                var videoInfo = videoInfoMgr.GetVideoFileInfo(checksum);
                if (videoInfo != null)
                {
                    int resolution = videoInfo.Height;

                    if (resolution > 0)
                    {
                        DataLocations calculatedLocation = resolutionResolver.GetHighestQualityLocation(resolution, extension);

                        int endIndex = locations.IndexOf(calculatedLocation);
                        if (endIndex > 0)
                        {
                            int count = locations.Count;
                            for (int index = 0; index < endIndex; index++)
                            {
                                DataLocations location = locations[index];
                                yield return location;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks one location in cloud storage by trying the web player URL first and the home API
        /// URL second. Each probe's stream is closed at once and only its Exists flag and Length
        /// are used, so a zero-length object counts as missing.
        /// </summary>
        public static bool DoesDataExistInAzure(IWebplayerApiClient webplayerApiClient, IWebProxy proxy, CvHomeUser user, CvHomeAdmin svcHome,
            int chapterId, DataLocations location, string checksum, string trackingCode)
        {
            Uri webplayerApiUri = null;

            // DefaultWebProxy is process-wide, so this call changes the proxy for every later
            // WebRequest in the process, not only the ones made here.
            WebRequest.DefaultWebProxy = proxy;

            webplayerApiUri = LibraryContentValidatorUtil.GetAzureUriWebPlayerApi(webplayerApiClient, chapterId, checksum, location, trackingCode);
            if (webplayerApiUri != null)
            {
                UriData webplayerApiUriData = WebRequestUtil.GetUriData(proxy, webplayerApiUri, null, null);
                if (webplayerApiUriData != null && webplayerApiUriData.Stream != null) webplayerApiUriData.Stream.Close();
                if (webplayerApiUriData != null && webplayerApiUriData.Exists && webplayerApiUriData.Length > 0)
                {
                    return true;
                }
            }

            // Runs whenever the web player path gives no URI or no data. The home API call can
            // throw, and that exception reaches the caller.
            webplayerApiUri = LibraryContentValidatorUtil.GetAzureUriHomeApi(svcHome, user, checksum, location);
            if (webplayerApiUri != null)
            {
                UriData homeApiUriData = WebRequestUtil.GetUriData(proxy, webplayerApiUri, null, null);
                if (homeApiUriData != null && homeApiUriData.Stream != null) homeApiUriData.Stream.Close();
                if (homeApiUriData != null && homeApiUriData.Exists && homeApiUriData.Length > 0)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Tries each location from highest down to the calculated one and stops at the first that
        /// exists. A null checksum, or video info that can't be resolved, gives false without any
        /// request.
        /// </summary>
        public static bool DoesDataExistInAzure(IWebplayerApiClient webplayerApiClient, VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver, IWebProxy proxy, CvHomeUser user, CvHomeAdmin svcHome, 
            int chapterId, string checksum, string extension, string trackingCode)
        {
            IEnumerable<DataLocations> locationEnumerator = LibraryContentValidatorUtil.GetGreaterToEqualLocations(videoInfoMgr, resolutionResolver, chapterId, checksum, extension);
            foreach (var location in locationEnumerator)
            {
                bool exists = DoesDataExistInAzure(webplayerApiClient, proxy, user, svcHome, chapterId, location, checksum, trackingCode);
                if (exists)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Same two-step source order as the single-location existence check, but it returns
        /// format-level ffprobe data tagged with the location. It returns null when neither source
        /// gives a readable result.
        /// </summary>
        public static LocationFfProbeResult GetAzureFfProbeResult(IWebplayerApiClient webplayerApiClient, IWebProxy proxy, IFfProbeMediaReader ffprobeReader, CvHomeUser user, CvHomeAdmin svcHome, int chapterId, DataLocations location, string checksum, string trackingCode)
        {
            Uri webplayerApiUri = null;
            FfProbeResult ffprobeResult = null;
            FfProbeResultContents content = FfProbeResultContents.Format;

            WebRequest.DefaultWebProxy = proxy;

            webplayerApiUri = LibraryContentValidatorUtil.GetAzureUriWebPlayerApi(webplayerApiClient, chapterId, checksum, location, trackingCode);
            if (webplayerApiUri != null)
            {
                ffprobeResult = GetFfProbeResult(proxy, ffprobeReader, webplayerApiUri, content);
                if (ffprobeResult != null)
                {
                    return new LocationFfProbeResult()
                    {
                        location = location,
                        result = ffprobeResult,
                    };
                }
            }

            webplayerApiUri = LibraryContentValidatorUtil.GetAzureUriHomeApi(svcHome, user, checksum, location);
            if (webplayerApiUri != null)
            {
                ffprobeResult = GetFfProbeResult(proxy, ffprobeReader, webplayerApiUri, content);
                if (ffprobeResult != null)
                {
                    return new LocationFfProbeResult()
                    {
                        location = location,
                        result = ffprobeResult,
                    };
                }
            }

            return null;
        }

        /// <summary>
        /// Walks locations from highest down to the calculated one and runs the web player then
        /// home API probe for each. The first readable format result ends the search.
        /// </summary>
        public static LocationFfProbeResult GetAzureFfProbeResult(IWebplayerApiClient webplayerApiClient, VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver,
            IWebProxy proxy, IFfProbeMediaReader ffprobeReader, CvHomeUser user, CvHomeAdmin svcHome, 
            int chapterId, string checksum, string extension, string trackingCode)
        {
            var content = FfProbeResultContents.Format;
            IEnumerable<DataLocations> locationEnumerator = LibraryContentValidatorUtil.GetGreaterToEqualLocations(videoInfoMgr, resolutionResolver, chapterId, checksum, extension);
            foreach (var location in locationEnumerator)
            {
                Uri webplayerApiUri = null;
                FfProbeResult ffprobeResult = null;

                WebRequest.DefaultWebProxy = proxy;

                webplayerApiUri = LibraryContentValidatorUtil.GetAzureUriWebPlayerApi(webplayerApiClient, chapterId, checksum, location, trackingCode);
                if (webplayerApiUri != null)
                {
                    ffprobeResult = GetFfProbeResult(proxy, ffprobeReader, webplayerApiUri, content);
                    if (ffprobeResult != null)
                    {
                        return new LocationFfProbeResult()
                        {
                            location = location,
                            result = ffprobeResult,
                        };
                    }
                }

                webplayerApiUri = LibraryContentValidatorUtil.GetAzureUriHomeApi(svcHome, user, checksum, location);
                if (webplayerApiUri != null)
                {
                    ffprobeResult = GetFfProbeResult(proxy, ffprobeReader, webplayerApiUri, content);
                    if (ffprobeResult != null)
                    {
                        return new LocationFfProbeResult()
                        {
                            location = location,
                            result = ffprobeResult,
                        };
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Probes the cache server's media URL for each location from highest down, passing a null
        /// proxy argument. It returns true on the first response that exists with a non-zero
        /// length.
        /// </summary>
        public static bool DoesDataExistInLocalCache(VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver, 
            string address, int chapterId, string checksum, string extension)
        {
            IWebProxy webProxy = null;

            IEnumerable<DataLocations> locationEnumerator = LibraryContentValidatorUtil.GetGreaterToEqualLocations(videoInfoMgr, resolutionResolver, chapterId, checksum, extension);
            foreach (var location in locationEnumerator)
            {
                Uri mediaUri = LibraryContentValidatorUtil.GetLocalCacheUri(address, checksum, location);
                UriData uriData = WebRequestUtil.GetUriData(webProxy, mediaUri, null, null);
                if (uriData != null && uriData.Stream != null) uriData.Stream.Close();
                if (uriData != null && uriData.Exists && uriData.Length > 0)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Same probe as DoesDataExistInLocalCache, but only over locations below the calculated
        /// one. It therefore returns false when the video already sits at the lowest location.
        /// </summary>
        public static bool DoesLowerDataExistInLocalCache(VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver,
            string address, int chapterId, string checksum, string extension)
        {
            IWebProxy webProxy = null;

            IEnumerable<DataLocations> locationEnumerator = LibraryContentValidatorUtil.GetLowerLocations(videoInfoMgr, resolutionResolver, chapterId, checksum, extension);
            foreach (var location in locationEnumerator)
            {
                Uri mediaUri = LibraryContentValidatorUtil.GetLocalCacheUri(address, checksum, location);
                UriData uriData = WebRequestUtil.GetUriData(webProxy, mediaUri, null, null);
                if (uriData != null && uriData.Stream != null) uriData.Stream.Close();
                if (uriData != null && uriData.Exists && uriData.Length > 0)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns format-level ffprobe data for the highest cached location that exists and can be
        /// read, together with that location. It returns null when none can.
        /// </summary>
        public static LocationFfProbeResult GetLocalCacheFfProbeResult(VideoFileInfoManager videoInfoMgr, RecordResolutionResolver resolutionResolver, IFfProbeMediaReader ffprobeReader,
            string address, int chapterId, string checksum, string extension)
        {
            var content = FfProbeResultContents.Format;
            IWebProxy webProxy = null;
            
            IEnumerable<DataLocations> locationEnumerator = LibraryContentValidatorUtil.GetGreaterToEqualLocations(videoInfoMgr, resolutionResolver, chapterId, checksum, extension);
            foreach (var location in locationEnumerator)
            {
                Uri mediaUri = LibraryContentValidatorUtil.GetLocalCacheUri(address, checksum, location);
                FfProbeResult ffprobeResult = GetFfProbeResult(webProxy, ffprobeReader, mediaUri, content);
                if (ffprobeResult != null)
                {
                    return new LocationFfProbeResult()
                    {
                        location = location,
                        result = ffprobeResult,
                    };
                }
            }

            return null;
        }

        /// <summary>
        /// An empty or null extension returns false before any URI is built, because GetBinaryUri
        /// needs it for the file name.
        /// </summary>
        public static bool DoesDataExistInBinary(IWebProxy proxy, string address, int chapterId, string extension)
        {
            if (string.IsNullOrEmpty(extension))
            {
                return false;
            }

            Uri binaryUri = LibraryContentValidatorUtil.GetBinaryUri(address, chapterId, extension);

            UriData uriData = WebRequestUtil.GetUriData(proxy, binaryUri, null, null);
            if (uriData != null && uriData.Stream != null) uriData.Stream.Close();
            if (uriData != null && uriData.Exists && uriData.Length > 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Reads container-level (Format) information from the binary URL. The stream-level variant
        /// below differs only in the content it requests.
        /// </summary>
        public static FfProbeResult GetBinaryFfProbeResult(IWebProxy proxy, IFfProbeMediaReader ffprobeReader, string address, int chapterId, string extension)
        {
            if (string.IsNullOrEmpty(extension))
            {
                return null;
            }

            Uri binaryUri = LibraryContentValidatorUtil.GetBinaryUri(address, chapterId, extension);
            var content = FfProbeResultContents.Format;
            return GetFfProbeResult(proxy, ffprobeReader, binaryUri, content);
        }

        /// <summary>
        /// Requests stream-level data, which GetVideoStream and the width, height and codec
        /// comparisons depend on.
        /// </summary>
        public static FfProbeResult GetBinaryFfProbeResultInStream(IWebProxy proxy, IFfProbeMediaReader ffprobeReader, string address, int chapterId, string extension)
        {
            if (string.IsNullOrEmpty(extension))
            {
                return null;
            }

            Uri binaryUri = LibraryContentValidatorUtil.GetBinaryUri(address, chapterId, extension);
            var content = FfProbeResultContents.Streams;
            return GetFfProbeResult(proxy, ffprobeReader, binaryUri, content);
        }

        /// <summary>
        /// Shared by every probe above. First it checks that the URI exists with a non-zero length,
        /// closing the stream it opened. Only then does it ask the reader whether it can read the
        /// URI, and read it. Any failed step gives null.
        /// </summary>
        static FfProbeResult GetFfProbeResult(IWebProxy proxy, IFfProbeMediaReader ffprobeReader, Uri mediaUri, FfProbeResultContents content)
        {
            UriData localUriData = WebRequestUtil.GetUriData(proxy, mediaUri, null, null);
            if (localUriData != null && localUriData.Stream != null) localUriData.Stream.Close();
            if (localUriData != null && localUriData.Exists && localUriData.Length > 0)
            {
                if (ffprobeReader.CanRead(mediaUri))
                {
                    FfProbeResult result = ffprobeReader.Read(mediaUri, content);
                    if (result != null)
                    {
                        return result;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Returns -1 when the result has no video stream, so callers can tell that apart from a
        /// real width. The result itself must not be null.
        /// </summary>
        public static int GetVideoWidth(FfProbeResult result)
        {
            FfProbeResult.StreamsResult streamsResult = GetVideoStream(result);
            if (streamsResult == null)
            {
                return -1;
            }

            return streamsResult.width;
        }

        public static int GetVideoHeight(FfProbeResult result)
        {
            FfProbeResult.StreamsResult streamsResult = GetVideoStream(result);
            if (streamsResult == null)
            {
                return -1;
            }

            return streamsResult.height;
        }

        /// <summary>
        /// Compares per-stream durations of the first video stream in each result. IsSameDuration
        /// uses the container durations instead. A missing video stream on either side gives false.
        /// </summary>
        public static bool IsSameDurationByStream(FfProbeResult result1, FfProbeResult result2)
        {
            FfProbeResult.StreamsResult videoStream1 = GetVideoStream(result1);
            if (videoStream1 == null)
            {
                return false;
            }
            FfProbeResult.StreamsResult videoStream2 = GetVideoStream(result2);
            if (videoStream2 == null)
            {
                return false;
            }

            double duration1;
            // A missing or unparsable duration leaves the value at 0, and IsCloseDuration then
            // decides how that 0 is treated.
            double.TryParse(videoStream1.duration, NumberStyles.Float, CultureInfo.InvariantCulture, out duration1);
            double duration2;
            double.TryParse(videoStream2.duration, NumberStyles.Float, CultureInfo.InvariantCulture, out duration2);

            if (IsCloseDuration(duration1, duration2))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Compares container durations from the format sections, parsed with the invariant culture
        /// so "12.5" reads the same under any locale. Both results must not be null.
        /// </summary>
        public static bool IsSameDuration(FfProbeResult result1, FfProbeResult result2)
        {
            FfProbeResult.FormatResult format1 = result1.format;
            if (format1 == null)
            {
                return false;
            }
            FfProbeResult.FormatResult format2 = result2.format;
            if (format2 == null)
            {
                return false;
            }

            double duration1;
            double.TryParse(format1.duration, NumberStyles.Float, CultureInfo.InvariantCulture, out duration1);
            double duration2;
            double.TryParse(format2.duration, NumberStyles.Float, CultureInfo.InvariantCulture, out duration2);

            if (IsCloseDuration(duration1, duration2))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Only heights are compared, so 1280x720 and 960x720 count as the same. Both heights must
        /// be positive.
        /// </summary>
        public static bool IsSameResolution(FfProbeResult result1, FfProbeResult result2)
        {
            FfProbeResult.StreamsResult videoStream1 = GetVideoStream(result1);
            if (videoStream1 == null)
            {
                return false;
            }
            FfProbeResult.StreamsResult videoStream2 = GetVideoStream(result2);
            if (videoStream2 == null)
            {
                return false;
            }

            if (videoStream1.height > 0 && videoStream1.height == videoStream2.height)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Uses ordinal, case-sensitive equality on codec names, and an empty or null first name
        /// never matches.
        /// </summary>
        public static bool IsSameCodec(FfProbeResult result1, FfProbeResult result2)
        {
            FfProbeResult.StreamsResult videoStream1 = GetVideoStream(result1);
            if (videoStream1 == null)
            {
                return false;
            }
            FfProbeResult.StreamsResult videoStream2 = GetVideoStream(result2);
            if (videoStream2 == null)
            {
                return false;
            }

            if (!string.IsNullOrEmpty(videoStream1.codec_name) && videoStream1.codec_name == videoStream2.codec_name)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Durations are in seconds. For example 10.5 and 10.2 differ by 0.3 s, which is 300 ms,
        /// and that is accepted when the setting is at least 300. Both values at 0 or below give
        /// false. Only one at 0 is still compared, so a tiny real duration can match an unparsed
        /// one.
        /// </summary>
        static bool IsCloseDuration(double duration1, double duration2)
        {
            if (duration1 <= 0 && duration2 <= 0)
            {
                return false;
            }

            double diff = Math.Abs(duration1 - duration2);
            double diffMilliSec = 1000 * diff;
            if (diffMilliSec <= durationDeviationMillisec)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the first stream whose type is "audio" ignoring case, or null when there are no
        /// streams or no match.
        /// </summary>
        static FfProbeResult.StreamsResult GetAudioStream(FfProbeResult result)
        {
            if (result.streams != null)
            {
                return result.streams.Where(s => string.Compare(s.codec_type, "audio", true) == 0).FirstOrDefault();
            }

            return null;
        }

        /// <summary>
        /// Returns the first video stream only, so a file with several video streams is judged by
        /// the earliest listed one. The result must not be null.
        /// </summary>
        static FfProbeResult.StreamsResult GetVideoStream(FfProbeResult result)
        {
            if (result.streams != null)
            {
                return result.streams.Where(s => string.Compare(s.codec_type, "video", true) == 0).FirstOrDefault();
            }

            return null;
        }

        /// <summary>
        /// Updates the record entry with message, status and a local-time tick stamp, then stores
        /// it. A null reporter, or any exception from the reporter, gives false.
        /// </summary>
        public static bool TryReportRecordValidationResult(ILibraryContentDeletionReporter reporter, LibraryRecordData record, string message,
            ProcessStatus recordProcessStatus)
        {
            if (reporter == null)
            {
                return false;
            }

            try
            {
                DateTime recordModificationDate = DateTime.Now;

                var recordResult = reporter.GetRecordResult(record);
                recordResult.Message = message;
                recordResult.LastModificationTimeStamp = recordModificationDate.Ticks;
                recordResult.Status = recordProcessStatus;
                reporter.SetRecordResult(recordResult);
                return true;
            }
            catch
            {
                return false;
            } 
        }

        /// <summary>
        /// Stamps the record and the chapter with the same tick value so both levels show one
        /// modification time. The chapter entry copies the chapter's current file status. Only the
        /// chapter's message and status change; the record keeps its own.
        /// </summary>
        public static bool TryReportChapterValidationResult(ILibraryContentDeletionReporter reporter, LibraryRecordData record, LibraryChapterData chapter,
            ProcessStatus chapterProcessStatus, string message)
        {
            if (reporter == null)
            {
                return false;
            }

            try
            {
                DateTime chapterModificationDate = DateTime.Now;

                var recordResult = reporter.GetRecordResult(record);
                recordResult.LastModificationTimeStamp = chapterModificationDate.Ticks;
                var chapterResult = reporter.GetChapterResult(record, chapter);
                chapterResult.FileStatus = chapter.FileStatus;
                chapterResult.LastModificationTimeStamp = chapterModificationDate.Ticks;
                chapterResult.Message = message;
                chapterResult.Status = chapterProcessStatus;
                reporter.SetChapterResult(recordResult, chapterResult);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The file status entry is picked by the expected status passed in. Record, chapter and
        /// file status entries all get one shared timestamp, and the three are handed together to
        /// the reporter in one call. Failures inside give false.
        /// </summary>
        public static bool TryReportFileStatusValidationResult(ILibraryContentDeletionReporter reporter, LibraryRecordData record, LibraryChapterData chapter,
            LibraryFileStatus expectingFileStatus, ProcessStatus fileStatusProcessStatus, string message)
        {
            if (reporter == null)
            {
                return false;
            }

            LibraryFileStatus fileStatus = expectingFileStatus;

            try
            {
                DateTime fileStatusModificationTimeStamp = DateTime.Now;

                var recordResult = reporter.GetRecordResult(record);
                recordResult.LastModificationTimeStamp = fileStatusModificationTimeStamp.Ticks;
                var chapterResult = reporter.GetChapterResult(record, chapter);
                chapterResult.LastModificationTimeStamp = fileStatusModificationTimeStamp.Ticks;
                var fileStatusResult = reporter.GetFileStatusResult(record, chapter, fileStatus);
                fileStatusResult.LastModificationTimeStamp = fileStatusModificationTimeStamp.Ticks;
                fileStatusResult.Message = message;
                fileStatusResult.Status = fileStatusProcessStatus;
                reporter.SetFileStatusResult(recordResult, chapterResult, fileStatusResult);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
