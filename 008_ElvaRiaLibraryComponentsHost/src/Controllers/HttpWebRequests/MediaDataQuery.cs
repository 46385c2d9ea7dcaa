/*
 * Parses request paths and query strings for cached media. ParseRouteQuery pulls the route value
 * out of a query. ParseLocalCacheFileInfo matches the file name at the end of a path against a
 * naming pattern, checks that the checksum is a GUID and the resolution is a known one, and builds
 * a LocalCacheFileInfo. Both regexes are built once in the static constructor and shared by every
 * call.
 */
using System;
using System.Text.RegularExpressions;
using System.IO;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    internal static class MediaDataQuery
    {
        /// <summary>
        /// Captures the checksum, stored file type, resolution and requested extension from names
        /// shaped like CV_&lt;checksum&gt;_&lt;type&gt;_&lt;resolution&gt;.&lt;ext&gt;.
        /// </summary>
        private const string FILE_NAME_PATTERN = @"CV_(?<checksum>[\w]+)_(?<fileType>\w+)_(?<resolution>\d+).(?<requestFileType>[\w]+)";
        /// <summary>
        /// The \b keeps the match on a whole route= key, and the captured value stops at the first
        /// character that is not a letter, digit or underscore.
        /// </summary>
        private const string ROUTE_PATTERN = @"\broute=(?<route>[\w]+)";

        private static Regex fileNameRegex;
        private static Regex routeRegex;

        static MediaDataQuery()
        {
            fileNameRegex = new Regex(FILE_NAME_PATTERN);
            routeRegex = new Regex(ROUTE_PATTERN);
        }

        /// <summary>
        /// Returns the first route value found, or null when the query has no route= key.
        /// </summary>
        public static string ParseRouteQuery(string query)
        {
            var regex = routeRegex;
            var match = regex.Match(query);
            if(match.Success)
            {
                var route = match.Groups["route"].Value;
				return route;
            }
            return null;
        }

        public static LocalCacheFileInfo ParseLocalCacheFileInfo(string query)
        {
            var uri = new Uri(query, UriKind.Relative);
            var fileName = Path.GetFileName(query);
            var regex = fileNameRegex;
            var match = regex.Match(fileName);
            if (match.Success)
            {
                var checksum = match.Groups["checksum"].Value;
                var fileGuid = Guid.Empty;


                // Because \w excludes hyphens, only the 32-digit GUID form can reach this parse,
                // and any checksum that is not a GUID makes the lookup return null.
                if (Guid.TryParse(checksum, out fileGuid))
                {
                    checksum = fileGuid.ToUpper();
                }
                else
                {
                    return null;
                }

                var fileType = match.Groups["fileType"].Value.ToLower();
                var resolution = match.Groups["resolution"].Value;
                var requestFileType = match.Groups["requestFileType"].Value.ToLower();
                var dataLocation = GetDataLocation(resolution);

                // Resolutions other than 240, 360, 480, 720 and 1080 have no data location and are
                // rejected.
                if(!dataLocation.HasValue)
                {
                    return null;
                }

                // For example, CV_<guid>_mp4_720.cache and CV_<guid>_mp4_720.mp4 both give
                // extension ".mp4" and location MP4_720, while CV_<guid>_mp4_720.webm falls
                // through to null.
                if (string.Compare(requestFileType, "cache", true) == 0 || string.Compare(fileType, requestFileType, true) == 0)
                {
                    var extension = "." + fileType;


                    var info = new LocalCacheFileInfo()
                    {
                        Checksum = checksum,
                        Extension = extension,
                        Location = dataLocation.Value
                    };

                    return info;
                }
            }
            return null;
        }

        /// <summary>
        /// Matches the exact string, so a value like 0720 or an empty string gives null.
        /// </summary>
        private static ElvaRia.Upload.Components.Controller.Database.DataLocations? GetDataLocation(string resolution)
        {
            ElvaRia.Upload.Components.Controller.Database.DataLocations? dataLocation = null;
            switch (resolution)
            {
                case "240":
                    dataLocation = ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_240;
                    break;
                case "360":
                    dataLocation = ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_360;
                    break;
                case "480":
                    dataLocation = ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_480;
                    break;
                case "720":
                    dataLocation = ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_720;
                    break;
                case "1080":
                    dataLocation = ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_1080;
                    break;
            }

			return dataLocation;
        }
    }
}
