using System;
using System.IO;
using System.Reflection;

using ElvaRia.Upload.Components.Extensions;
using ElvaRia.Upload.Components.Controller.Database;
using static ElvaRiaPackageUtil.ClkPackage;
using ElvaRiaPackageUtil.Log;
namespace ElvaRia.Upload.Components.Data
{
    /// <summary>
    /// The file path finder is for providing all the file related to any of chapter retrieved by the chapter id.
    /// </summary>
    public static class FilePathFinder
    {
        #region Converted file path functions

        /// <summary>
        /// Get the converted file path of the chapter that the upload tool is processing.
        /// </summary>
        /// <param name="localCacheRootDirPath">The local cache root directory path that has the checksum data.</param>
        /// <param name="checksum">The checksum that determines the name of the file.</param>
        /// <param name="location">Indicates which location the file should be extracted.</param>
        /// <returns>The expected file path of the converted data.</returns>
        public static string GetConvertedFilePath(string localCacheRootDirPath, string checksum, DataLocations location, ObjectType mediaType = ObjectType.Chapter)
        {
            string filePath = null;
            string strExtension = ".mp4";

            // Only chapters pick the extension by location. Audio chapters and other types stay
            // with ".mp4".
            if (mediaType == ObjectType.Chapter)
            {
                strExtension = GetConvertedFileExtension(location);
            }
            else if (mediaType == ObjectType.Audio_Chapter)
            {
                strExtension = ".mp4"; //default to mp4 file format for audio chapter converted file.
            }

            // The backslash keeps the combined path inside the root folder.
            if (!localCacheRootDirPath.EndsWith(@"\"))
                localCacheRootDirPath += @"\";
            string sourcePath = Path.Combine(localCacheRootDirPath, @"Cache\Converted Files\");


            if (location != DataLocations.ALL)
            {
                // Example: checksum "abc" with location Normal gives "...\Cache\Converted
                // Files\abc_Normal.wmv". With ALL it gives "abc.mp4".
                filePath = string.Format("{0}{1}_{2}{3}", sourcePath, checksum, location.ToString(), strExtension);
            }
            else
            {
                filePath = string.Format("{0}{1}{2}", sourcePath, checksum, strExtension);
            }

            return filePath;
        }
        #endregion

        #region Chapter Cached File Path

        /// <summary>
        /// Get the local cache file dir.
        /// </summary>
        public static string GetCachedFileDirPath(string localCacheRootDirPath)
        {
            // The result always ends in a backslash, so a file name can be added straight after
            // it.
            return Path.Combine(localCacheRootDirPath,
                @"Cache\Home\",
                @"Media\");
        }

        /// <summary>
        /// Wrapper to get the file path based on the chosen resolution. Spec:
        /// [My] Computer\Local Disk (C:)
        /// \Documents and Settings
        /// \All Users
        /// \Application Data
        /// \ElvaRia
        /// \Cache
        /// \Home
        /// \Media
        /// \CV_[checksum]_[resolution].cache"
        /// </summary>       
        public static string GetCachedFilePath(string localCacheRootDirPath, string checksum, DataLocations location)
        {
            string fileName = null;

            if (location != DataLocations.ALL)
            {
                // Example: "CV_abc_Normal.cache". These names have no "_MP4_" part, so they don't
                // match the pattern used in CacheFileUtility.
                fileName = string.Format("{0}{1}_{2}{3}",
                    "CV_",
                    checksum,
                    location.ToString(),
                    ".cache");
            }
            else
            {
                fileName = string.Format("{0}{1}{2}",
                   "CV_",
                   checksum,
                   ".cache");
            }

            var searchResultPath = GetCachedFileDirPath(localCacheRootDirPath);

            return string.Format("{0}{1}", searchResultPath, fileName);
        }
        #endregion

        #region GetConvertedFileExtension

        /// <summary>
        /// Get the converted file extension according to the location.
        /// The convention of the file extenstion is:
        /// wmv - Normal
        /// mp4 - Compressed/HighCompressed
        /// </summary>
        /// <param name="location"></param>
        /// <returns></returns>
        public static string GetConvertedFileExtension(DataLocations location) 
        {
            string strExtension = null;

            // Only Normal maps to ".wmv". Every other location, including ALL, maps to ".mp4".
            if (location == DataLocations.Normal)
            {
                strExtension = ".wmv";
            }
            else
            {
                strExtension = ".mp4";
            }

            return strExtension;
        }
        #endregion

        /// <summary>
        /// Gets the entry execution assembly path and puts a backslash at the end.
        /// </summary>
        public static string GetEntryDirPath()
        {
            // GetEntryAssembly returns null in a host without a managed entry point (unmanaged code,
            // a test runner); this assembly's folder stands in for it there.
            var entryAssemblyLocation = Path.GetDirectoryName((Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly()).Location);

            // Makes sure there is exactly one trailing separator.
            return entryAssemblyLocation.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;

        }
    }
}
