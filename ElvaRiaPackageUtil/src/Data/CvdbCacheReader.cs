using System;
using System.IO;
using System.Linq;

namespace ElvaRiaPackageUtil.CvCache
{
    /// <summary>
    /// Finds the converted copies of a record's chapters and audio: the local cache's own copy
    /// (Cache\Home\Media\CV_checksum.cache, which the wireless run makes), else the files named by
    /// their checksum (checksum.ext, or checksum_location.ext) in Cache\Converted Files\ under the
    /// local cache folder, else under the library's data folder.
    /// </summary>
    public class CvdbCacheReader : IDisposable
    {
        private const string ConvertedFilesDir = @"Cache\Converted Files\";
        private const string CachedFilesDir = @"Cache\Home\Media\";

        private readonly string binaryDirPath;

        public CvdbCacheReader(string binaryDirPath)
        {
            this.binaryDirPath = binaryDirPath;
        }

        public string LocalCacheDataPath { private get; set; }

        /// <summary>
        /// Sets CachedData of every chapter and audio chapter that has a converted copy.
        /// </summary>
        public void FillCachedData(ClkPackage clkPkg)
        {
            foreach (ClkPackage.AttachedFile file in clkPkg.Chapters.Cast<ClkPackage.AttachedFile>().Concat(clkPkg.Audios))
            {
                string cachedPath = this.FindConvertedFile(file.Checksum);
                if (cachedPath != null)
                {
                    file.CachedData = new ClkPackage.AttachedFile
                    {
                        Record = clkPkg,
                        RecordID = file.RecordID,
                        ID = file.ID,
                        Number = file.Number,
                        Title = file.Title,
                        Checksum = file.Checksum,
                        Path = cachedPath,
                        Extension = Path.GetExtension(cachedPath),
                        Size = new FileInfo(cachedPath).Length,
                    };
                }
            }
        }

        private string FindConvertedFile(string checksum)
        {
            if (string.IsNullOrEmpty(checksum))
                return null;
            if (!string.IsNullOrEmpty(this.LocalCacheDataPath))
            {
                string cached = Path.Combine(this.LocalCacheDataPath, CachedFilesDir + "CV_" + checksum + ".cache");
                if (File.Exists(cached))
                    return cached;
            }
            foreach (string root in new[] { this.LocalCacheDataPath, this.binaryDirPath })
            {
                if (string.IsNullOrEmpty(root))
                    continue;
                string dir = Path.Combine(root.EndsWith(@"\") || root.EndsWith("/") ? root : root + @"\", ConvertedFilesDir);
                if (!Directory.Exists(dir))
                    continue;
                string found = Directory.GetFiles(dir, checksum + ".*").Concat(Directory.GetFiles(dir, checksum + "_*.*"))
                    .FirstOrDefault();
                if (found != null)
                    return found;
            }
            return null;
        }

        public void Dispose()
        {
        }
    }
}
