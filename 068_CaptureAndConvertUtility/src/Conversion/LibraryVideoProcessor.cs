/*
 * Converts the videos of a library database into WMV files and refreshes their encrypted cache
 * copies. The set of videos comes from VideoIds when it is filled in advance, otherwise from
 * FolderId, otherwise from a "-->"-separated FolderPath that is matched against the CV_Categories
 * table. For each video, ClkPackage reads the library record and yields chapters. Each extracted
 * chapter goes through CvConversionProcessor with ProfileFilePath and is written to a file named
 * by its checksum. ReplaceCachedVideos then copies that file into the cache and encrypts it. All
 * inputs are properties that must be set before Start, and BinaryDataPath must not be null.
 */
using System;
using System.IO;
using System.Data;
using System.Collections.Generic;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace CaptureAndConvertUtility.Conversion
{
    class LibraryVideoProcessor: CvProcessor
    {
        /// <summary>
        /// Connection path used both for the folder and video lookups and for
        /// ClkPackage.ReadLibraryRecord.
        /// </summary>
        public string DatbaseFilePath { get; set; }
        /// <summary>
        /// Root for the converted and cache files; it is rewritten to end in exactly one directory
        /// separator before conversion starts.
        /// </summary>
        public string BinaryDataPath { get; set; }
        public string ProfileFilePath { get; set; }
        public double AspectRatio { get; set; }
        /// <summary>
        /// A non-empty list set before Start takes priority over FolderId and FolderPath. Folder
        /// lookups append to this list.
        /// </summary>
        public List<int> VideoIds { get; set; }
        public int FolderId { get; set; }
        public string FolderPath { get; set; }
        public int IncludingSubfolders { get; set; }

        public LibraryVideoProcessor()
        {
            DatbaseFilePath = null;
            BinaryDataPath = null;
            ProfileFilePath = null;
            AspectRatio = 0.0;
            VideoIds = new List<int>();
            // Zero here and a null FolderPath mean no folder is selected, so only preset VideoIds
            // are converted.
            FolderId = 0;
            FolderPath = null;
            IncludingSubfolders = 0;
        }

        /// <summary>
        /// The parameter is ignored, and the whole conversion runs on the calling thread before
        /// Start returns.
        /// </summary>
        public override void Start(object parameter)
        {
            ConvertLibraryVideos();
        }

        public override void Stop()
        {
            // Not implemented
        }
        public override void Abort()
        {
            // Not implemented
        }
        public override void WaitForFinish()
        {
            // Not implemented
        }

        void ConvertLibraryVideos()
        {
            // Priority is explicit IDs, then FolderId, then FolderPath. If none is given, the list
            // stays empty and the loop below does nothing.
            if (VideoIds.Count <= 0)
            {
                if (FolderId > 0)
                {
                    VideoIds.AddRange(GetVideosByFolderId(FolderId));
                }
                else if (!String.IsNullOrEmpty(FolderPath))
                {
                    // A path that matches no folder, or more than one, throws here before any
                    // video is converted.
                    FolderId = GetFolderByPath(FolderPath);
                    VideoIds.AddRange(GetVideosByFolderId(FolderId));
                }
            }
            // Trailing separators are trimmed and one is added back, so "D:\Lib\\" and "D:\Lib"
            // both become "D:\Lib\". The format strings below rely on this.
            BinaryDataPath = String.Format("{0}{1}", BinaryDataPath.TrimEnd(Path.DirectorySeparatorChar), Path.DirectorySeparatorChar);
            LoggerManager<CvLogger>.RecordMessage(null, String.Format("{0} video(s) are found.", VideoIds.Count), "{31087A85-F93C-414e-82EC-E093B00BA303}");
            foreach (var vid in VideoIds)
            {            
                using (ClkPackage clkPkg = new ClkPackage())
                {
                    clkPkg.ReadLibraryRecord(true, vid, DatbaseFilePath, BinaryDataPath);

                    // Record that in the log:
                    LoggerManager<CvLogger>.RecordMessage(null, String.Format("Convert video: ({0}){1}", clkPkg.ID, clkPkg.Title), "{5483330E-5032-4e67-8202-4730A9494639}");

                    foreach (ClkPackage.Chapter chapter in clkPkg.Chapters)
                    {
                        String filePath = chapter.Extract();
                        // Naming the output by checksum ties it to the cache entry that
                        // ReplaceCachedVideos builds from the same checksum.
                        String destFilePath = string.Format(@"{0}Cache\Converted Files\{1}.wmv", BinaryDataPath, chapter.Checksum);

                        using (CvConversionProcessor cvconverter = new CvConversionProcessor())
                        {
                            LoggerManager<CvLogger>.RecordMessage(null, String.Format("Convert chapter {0}, {1} (({2}){3})", chapter.Number, chapter.Title, clkPkg.ID, clkPkg.Title), "{278E7E05-72D6-41a5-98DB-D87EE7750DEF}");
                            cvconverter.SourceFilePath = filePath;
                            cvconverter.DestinationFilePath = destFilePath;
                            cvconverter.ProfileFilePath = this.ProfileFilePath;
                            cvconverter.Start(null);
                            // Copies whatever is at destFilePath once Start has returned.
                            ReplaceCachedVideos(destFilePath, chapter.Checksum);
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Walks the split path recursively. A negative parentCateId is used only on the first
        /// call, so the first title may match a category at any depth. Each later title must be a
        /// child of the row matched one level up. Only rows that match the last title are returned.
        /// If the list is empty, Count - 1 is -1, neither branch runs, and the result is empty.
        /// </summary>
        private List<ElvaRiaVideo.CV_CategoriesRow> GetFolderRowsByPath(ElvaRiaVideo dsLib, List<string> folderPathPara, int currentPathIndex, int parentCateId)
        {
            List<ElvaRiaVideo.CV_CategoriesRow> foundFolderRows = new List<ElvaRiaVideo.CV_CategoriesRow>(); 
            if (parentCateId < 0)
            {
                if (currentPathIndex < folderPathPara.Count - 1)
                {
                    // Doubling single quotes keeps a title such as O'Neil a valid DataTable.Select
                    // string literal.
                    DataRow[] rows = dsLib.CV_Categories.Select(String.Format("CategoryTitle='{0}'", folderPathPara[currentPathIndex].Replace("'", "''")));
                    foreach (ElvaRiaVideo.CV_CategoriesRow cateRow in rows)
                    {
                        foundFolderRows.AddRange(GetFolderRowsByPath(dsLib, folderPathPara, currentPathIndex + 1, cateRow.ID));
                    }
                }
                else if (currentPathIndex == folderPathPara.Count - 1)
                {
                    DataRow[] rows = dsLib.CV_Categories.Select(String.Format("CategoryTitle='{0}'", folderPathPara[currentPathIndex].Replace("'", "''")));
                    foreach (ElvaRiaVideo.CV_CategoriesRow cateRow in rows)
                    {
                        foundFolderRows.Add(cateRow);
                    }
                }
            }
            else
            {
                if (currentPathIndex < folderPathPara.Count - 1)
                {
                    DataRow[] rows = dsLib.CV_Categories.Select(String.Format("CategoryTitle='{0}' AND ParentID={1}", folderPathPara[currentPathIndex].Replace("'", "''"), parentCateId));
                    foreach (ElvaRiaVideo.CV_CategoriesRow cateRow in rows)
                    {
                        foundFolderRows.AddRange(GetFolderRowsByPath(dsLib, folderPathPara, currentPathIndex + 1, cateRow.ID));
                    }
                }
                else if (currentPathIndex == folderPathPara.Count - 1)
                {
                    DataRow[] rows = dsLib.CV_Categories.Select(String.Format("CategoryTitle='{0}' AND ParentID={1}", folderPathPara[currentPathIndex].Replace("'", "''"), parentCateId));
                    foreach (ElvaRiaVideo.CV_CategoriesRow cateRow in rows)
                    {
                        foundFolderRows.Add(cateRow);
                    }
                }
            }
                
            return foundFolderRows;
        }

        /// <summary>
        /// Splits the path on "--&gt;" and drops empty pieces. For example, "A--&gt;--&gt;B" gives
        /// "A", then an empty piece that is skipped, then "B" from the remainder. The method then
        /// requires exactly one matching category and returns its ID.
        /// </summary>
        private int GetFolderByPath(String folderPath)
        {
            int folderId = -1;

            // Parse parameter to get the folders:
            int currentPathIndex = 0;
            int findPos = -1;
            string findString = "-->";
            List<string> folderPathPara = new List<string>();
            findPos = folderPath.IndexOf(findString, currentPathIndex);
            while (findPos > 0)
            {
                String perFolderTitle = folderPath.Substring(currentPathIndex, findPos - currentPathIndex);
                if (!String.IsNullOrEmpty(perFolderTitle))
                {
                    folderPathPara.Add(perFolderTitle);
                }
                currentPathIndex = findPos + findString.Length;
                findPos = folderPath.IndexOf(findString, currentPathIndex);
            }
            // Process the remain string
            if (findPos < 0)
            {
                if (currentPathIndex < folderPath.Length)
                {
                    String remainingStr = folderPath.Substring(currentPathIndex);
                    if (!String.IsNullOrEmpty(remainingStr))
                    {
                        folderPathPara.Add(remainingStr);
                    }
                }
            }
            using (Database db = new Database(DatbaseFilePath))
            {
                using (ElvaRiaVideo dsLib = new ElvaRiaVideo())
                {
                    // Disabling constraint checks lets the single table be filled on its own
                    // without failing on constraints that refer to other tables.
                    dsLib.EnforceConstraints = false;
                    DataSet ds = dsLib;
                    String cmd = "SELECT * FROM CV_Categories";
                    db.Fill(ref ds, dsLib.CV_Categories.TableName, cmd);

                    // Passing -1 as the parent starts the search with no ParentID filter on the
                    // first title.
                    List<ElvaRiaVideo.CV_CategoriesRow> cateRows = GetFolderRowsByPath(dsLib, folderPathPara, 0, -1);
                    if (cateRows.Count == 0)
                    {
                        throw new Exception (String.Format("No folder is found with path {0}", folderPath));
                    }
                    else if (cateRows.Count > 1)
                    {
                        string folderIdStr = string.Empty;
                        foreach (ElvaRiaVideo.CV_CategoriesRow row in cateRows)
                        {
                            folderIdStr += row.ID.ToString() + ", ";
                        }
                        // Removes the trailing ", " so that IDs 3 and 7 are reported as "3, 7".
                        folderIdStr = folderIdStr.TrimEnd(new char[]{' ', ','});
                        throw new Exception(String.Format("More than one paths are found with path {0}. ID: {1}", folderPath, folderIdStr));
                    }
                    else
                    {
                        folderId = cateRows[0].ID;
                    }
                }
            }

            return folderId;
        }

        /// <summary>
        /// Returns only videos whose CategoryID equals the folder, so videos in subfolders are not
        /// included. An empty folder gives an empty list.
        /// </summary>
        private List<int> GetVideosByFolderId(int folderId)
        {
            List<int> vidIdList = new List<int>();
            using (Database db = new Database(DatbaseFilePath))
            {
                using (ElvaRiaVideo dsLib = new ElvaRiaVideo())
                {
                    dsLib.EnforceConstraints = false;
                    DataSet ds = dsLib;
                    String cmd = String.Format("SELECT * FROM CV_Videos WHERE CategoryID={0}", folderId);
                    db.Fill(ref ds, dsLib.CV_Videos.TableName, cmd);

                    foreach (ElvaRiaVideo.CV_VideosRow videoRow in dsLib.CV_Videos.Rows)
                    {
                        vidIdList.Add(videoRow.ID);
                    }
                }
            }
            return vidIdList;
        }

        /// <summary>
        /// The cache entry CV_{checksum}.cache is replaced by an encrypted copy. The converted file
        /// itself is left unencrypted.
        /// </summary>
        private void ReplaceCachedVideos(String sourceFilePath, String fileChecksum)
        {
            String cacheFilePath = String.Format(@"{0}Cache\Home\Media\CV_{1}.cache", this.BinaryDataPath, fileChecksum);
            if (File.Exists(cacheFilePath))
            {
                // File.Copy without the overwrite flag throws when the destination exists, so any
                // old entry is removed first.
                File.Delete(cacheFilePath);
            }
            using (CvCrypto engine = new CvCrypto())
            {
                File.Copy(sourceFilePath, cacheFilePath);
                // Encryption is applied in place to the copy after copying, so the cache file ends
                // up holding the encrypted bytes.
                engine.EncryptFile(cacheFilePath);
            }
        }
    }
}
