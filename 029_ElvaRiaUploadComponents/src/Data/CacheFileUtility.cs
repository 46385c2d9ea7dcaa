/*
 * Locates a chapter's cached MP4 video files under the cache media folder that
 * FilePathFinder.GetCachedFileDirPath derives from a root (root\Cache\Home\Media\). Each file
 * there is named CV_{checksum}_MP4_{resolution}.cache. The existence check runs a wildcard
 * enumeration, the path builder fills in one resolution, and the parser recovers the resolution
 * from such a path. Every method logs and swallows exceptions and returns false or null instead.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Data
{
    public static class CacheFileUtility
    {
        /// <summary>
        /// Returns true only when at least one CV_{checksum}_MP4_*.cache file exists; a missing
        /// cache directory makes the enumeration null and the result false.
        /// </summary>
        public static bool IsVideoLocalCacheFileExisted(string localCacheRootDir, string chapterChecksum)
        {
            bool blReturn = false;

            try
            {
                if (string.IsNullOrEmpty(localCacheRootDir) || string.IsNullOrEmpty(chapterChecksum))
                    return false;

                var sortedChapterFiles = EnumerateLocalCacheVideoFiles(localCacheRootDir, chapterChecksum);

                // Any() is what actually walks the lazy enumeration, so I/O errors raised while
                // listing surface here and are caught below.
                if (sortedChapterFiles != null)
                    blReturn = sortedChapterFiles.Any();
            }
            catch(Exception e)
            {
                CvLogger.RecordMessage(e, null, "{FC08D664-BA48-47CA-97DD-CB7CFA1D090D}");
            }

            return blReturn;
        }

        /// <summary>
        /// Provide Enumeration of Local Cache Video File.
        /// Using Temp filename to get the list of files available for enumeration.
        /// </summary>
        /// <param name="localCacheRootDir"></param>
        /// <param name="chapterChecksum"></param>
        /// <returns>IEnumerable string Collection</returns>
        public static IEnumerable<string> EnumerateLocalCacheVideoFiles(string localCacheRootDir, string chapterChecksum)
        {
            IEnumerable<string> sortedChapterFiles = null;
            string seachResultPath = null;
            string chapterFileName = null;

            try
            {
                if (string.IsNullOrEmpty(localCacheRootDir) || string.IsNullOrEmpty(chapterChecksum))
                    return null;

                // Root "C:\Data" gives "C:\Data\Cache\Home\Media\"; a missing folder returns null
                // rather than an empty sequence.
                seachResultPath = FilePathFinder.GetCachedFileDirPath(localCacheRootDir);

                if (Directory.Exists(seachResultPath) == false)
                    return null;

                // The wildcard spans the resolution part, so checksum "ab12" matches
                // CV_ab12_MP4_720.cache and CV_ab12_MP4_1080.cache alike.
                chapterFileName = string.Format("CV_{0}_MP4_*.cache", chapterChecksum);
                // EnumerateFiles is lazy: this returns before the directory is read, and errors
                // during listing reach whoever iterates.
                sortedChapterFiles = Directory.EnumerateFiles(seachResultPath, chapterFileName, SearchOption.TopDirectoryOnly);
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{228A3023-37ED-4504-BD0F-A042D24ED28F}");
            }

            return sortedChapterFiles;
        }

        /// <summary>
        /// Builds the expected path for one resolution without checking that the file exists; an
        /// empty root or checksum gives null.
        /// </summary>
        public static string GetVideoLocalCacheFilePath(string localCacheRootDir, string chapterChecksum, string target)
        {
            string filePath = null;

            try
            {
                if (string.IsNullOrEmpty(localCacheRootDir) || string.IsNullOrEmpty(chapterChecksum))
                    return null;

                var searchResultPath = FilePathFinder.GetCachedFileDirPath(localCacheRootDir);
                var chapterFileName = string.Format("CV_{0}_MP4_{1}.cache", chapterChecksum, target);

                filePath = Path.Combine(searchResultPath, chapterFileName);
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{FF302C39-5DFA-4576-AB81-7DAC76ECB7B9}");
            }

            return filePath;
        }

        /// <summary>
        /// Takes everything after the first "_MP4_" in the file name, minus its extension:
        /// "CV_ab12_MP4_720.cache" becomes "CV_ab12_MP4_720", the match is found at index 7 (case
        /// ignored), and the substring from index 12 yields "720".
        /// </summary>
        public static string ParseLocalCacheFileResolution(string localCacheFilePath)
        {
            string resolution = null;

            try
            {
                if (!string.IsNullOrEmpty(localCacheFilePath))
                {
                    var fileName = Path.GetFileNameWithoutExtension(localCacheFilePath);

                    int startIndex = fileName.IndexOf("_MP4_", StringComparison.OrdinalIgnoreCase);

                    resolution = fileName.Substring(startIndex + 5).Trim();
                }
            }
            catch (Exception e)
            {
                CvLogger.RecordMessage(e, null, "{6A402F03-7BAF-4E8E-931A-36A993047B93}");
            }

            return resolution;
        }
    }
}
