/*
 * Keeps a local cache of which data items are already present on the remote servers, so that
 * repeated checks can skip network calls. Each item is reduced to a checksum string. The first two
 * characters of that string pick one of the XML bucket files named SyncFile_XX.xml under the sync
 * directory, and an item counts as synced when its bucket holds a FileSync entry with that
 * Checksum and a positive SyncDate in ticks. Query methods look in the cache first and, only when
 * checkOnline is set, ask the remote service or send an HTTP request, recording a positive answer
 * with SaveDataSyncInfoToXml. Loading, creating and saving a bucket file go through overrides that
 * hold a per-bucket lock taken from a static table shared by every instance, and most failures are
 * logged and turned into a not-synced result.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Net;
using System.Threading;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Linq;
using System.Xml.Xsl;
using System.Linq;
using System.Text.RegularExpressions;
using ElvaRia.Upload.Components.au.com.elvaria.home;
using ElvaRia.Upload.Components.Controller.Database.XPath;
using ElvaRia.Upload.Components.Net;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Controller.Database
{
    /// <summary>
    /// Builds on SyncManager, whose GetService lookups supply the calculator, user, home service
    /// and proxy, and whose XML load, create and save routines are wrapped here with per-bucket
    /// locking.
    /// </summary>
    public class FileSyncManager : SyncManager
    {
        /// <summary>
        /// A cache entry is a FileSync element holding a Checksum child with the identifier and a
        /// SyncDate child with the sync time as DateTime ticks, all looked up in the root's default
        /// namespace.
        /// </summary>
        private const string FILE_INFO_ELEMENT = "FileSync";
        private const string FILE_CHECKSUM_ELEMENT = "Checksum";
        private const string FILE_SYNC_TIME_ELEMENT = "SyncDate";

        /// <summary>
        /// Appended to BinaryDirPath after Cache\ by GetSyncFileDirPath; it ends with a backslash
        /// so the bucket file name can be concatenated directly.
        /// </summary>
        private const string SYNC_FILE_DIR_NAME = @"Common\File Sync\";
        /// <summary>
        /// A bucket file name is this prefix plus the uppercased first two characters of the
        /// checksum, e.g. SyncFile_3F.xml.
        /// </summary>
        private const string SYNC_FILE_XML_PREFIX = "SyncFile_";
        /// <summary>
        /// Each base address ends in a slash, so the Uri(base, relative) constructor appends the
        /// file name instead of replacing the last path segment.
        /// </summary>
        private static readonly Uri CoverImageBaseUri = new Uri("http://home.media.example/coverimages/");
        private static readonly Uri ResourceBaseUri = new Uri("http://home.media.example/resources/");
        private static readonly Uri SubtitleBaseUri = new Uri("http://subtitles.media.example/");
        private static readonly Uri ThumbnailBaseUri = new Uri("http://home.media.example/chapterimages/");
        
        /// <summary>
        /// Captures the two-character bucket key from a bucket file name; the pattern is not
        /// anchored, so it can match anywhere in the name.
        /// </summary>
        private static Regex xmlRegex = new Regex(@"SyncFile_(?<key>[\w]{2}).xml");
        /// <summary>
        /// Filled once by the static constructor and afterwards only read by GetSyncRootInfo; being
        /// static, it is shared by all instances, so two managers touching the same bucket file use
        /// the same lock word.
        /// </summary>
        private static Dictionary<String, SyncRootInfo> syncRoots;

        /// <summary>
        /// AccessLock is passed by reference to ThreadSafeAccessor, so it has to stay a field; a
        /// property cannot be passed by ref.
        /// </summary>
        private class SyncRootInfo
        {
            public Int32 AccessLock = 0;
        }
        
        /// <summary>
        /// Selects the base URI and file-name prefix in RemoteDataSync and the service check in
        /// RemoteDataExists.
        /// </summary>
        enum FileType
        { 
            COVER_IMAGE = 0,
            CHAPTER_IMAGE = 1,
            RESOURCE = 2,
            SUBTITLE = 3
        }

        /// <summary>
        /// Kept in step with BinaryDirPath: set in the constructor and recomputed whenever the
        /// property is assigned.
        /// </summary>
        private String syncFileDirPath;
        public override String BinaryDirPath
        {
            get
            {
                return base.BinaryDirPath;
            }
            set
            {
                // The base value is stored first so GetSyncFileDirPath reads the new path; all
                // later bucket lookups then target the new directory.
                base.BinaryDirPath = value;
                syncFileDirPath = GetSyncFileDirPath(base.BinaryDirPath);
            }
        }

        /// <summary>
        /// Creates one SyncRootInfo for every pair of the 16 uppercase hex digits, 256 keys from
        /// "11" through "FF" including "00", matching the uppercased prefix that
        /// GetFileSyncXmlFilePath puts into file names.
        /// </summary>
        static FileSyncManager() 
        {
            String keySeeds = "1234567890ABCDEF";
            FileSyncManager.syncRoots = new Dictionary<String, SyncRootInfo>();
            for (int row = 0; row < 16; ++row)
            {
                Char rowKey = keySeeds[row];
                for (int column = 0; column < 16; ++column)
                {
                    Char columnKey = keySeeds[column];
                    // The empty string forces string concatenation; adding the two chars directly
                    // would yield their integer sum.
                    String key = rowKey + "" + columnKey;
                    FileSyncManager.syncRoots.Add(key, new SyncRootInfo());
                }
            }
        }

        public FileSyncManager(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // Uses whatever BinaryDirPath the base constructor left; assigning the property later
            // moves the cache to a new directory.
            syncFileDirPath = GetSyncFileDirPath(base.BinaryDirPath);

            // The calculator is required up front because GetXmlIdentifier uses it without a null
            // check.
            if (this.GetService<CvCalculator>() == null)
                throw new System.Exception("no calculator service is provided.");
        }

        ~FileSyncManager()
        {
            // Follows the dispose pattern, passing false to the base Dispose from the finalizer.
            Dispose(false);
        }

        /// <summary>
        /// Cache-only check on the identifier exactly as given: no location hashing and no network
        /// call.
        /// </summary>
        public Boolean IsDataSync(String identifier)
        {
            return GetDataSyncInfoFromXml(identifier) > 0;
        }

        /// <summary>
        /// WMV_300 identifiers are cached as given and other locations under an MD5 of
        /// "identifier_location", so the same identifier is tracked separately for each location.
        /// </summary>
        public Boolean IsDataSync(String identifier, Boolean checkOnline, DataLocations location)
        {
            String xmlIdentifier = GetXmlIdentifier(identifier, location);

            if (GetDataSyncInfoFromXml(xmlIdentifier) > 0)
            {
                return true;
            }
            else
            {
                Boolean isSync = false;

                // The remote queries take the raw identifier while the cache is written under the
                // derived one, so later cache lookups must also go through GetXmlIdentifier.
                if (checkOnline)
                {
                    // For WMV_300 the server's upload-location answer decides; other locations ask
                    // the home service for availability, which throws when the user or home
                    // service is missing.
                    if (location == DataLocations.WMV_300)
                        isSync = GetDataSyncInfoFromRemoteServer(identifier);
                    else
                        isSync = GetDataAzureAvailableStatus(identifier, location);

                    if (isSync)
                    {
                        SaveDataSyncInfoToXml(xmlIdentifier);
                    }
                }

                return isSync;
            }
        }

        /// <summary>
        /// Cover images need filePath because their checksum comes from the file's size and write
        /// time; see RemoteDataSync.
        /// </summary>
        public Boolean CoverImageSync(Guid recordGuid, String filePath, Boolean checkOnline)
        {
            return RemoteDataSync(recordGuid, FileType.COVER_IMAGE, filePath, checkOnline);
        }

        /// <summary>
        /// Unlike CoverImageSync, the caller supplies the cover image identifier, such as one from
        /// CreateCoverImageIdentifier, and the online check sends both the record GUID and that
        /// identifier to the service.
        /// </summary>
        public Boolean IsCoverImageSynced(Guid recordGuid, String identifier, Boolean checkOnline)
        {
            Boolean isSync = false;
            try
            {
                if (GetDataSyncInfoFromXml(identifier) > 0)
                {
                    isSync = true;
                }
                else if (checkOnline)
                {
                    if (IsCoverImageExistedInOnline(recordGuid, identifier))
                    {
                        SaveDataSyncInfoToXml(identifier);
                        isSync = true;
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Any exception makes the method report the image as synced, and the error is only
                // logged, so a failed check yields true.
                isSync = true;
                LoggerManager<CvLogger>.RecordMessage(ex, "Failed to verify whether the cover image is synced online.", "{22F2E6C4-68F4-4F5A-BA16-11853FCFEEB8}");
            }

            return isSync;
        }

        /// <summary>
        /// Thumbnails are keyed by the GUID alone, so no file path is needed and null is passed.
        /// </summary>
        public Boolean ChapterThumbnailSync(Guid checksum, Boolean checkOnline)
        {
            return RemoteDataSync(checksum, FileType.CHAPTER_IMAGE, null, checkOnline);
        }

        /// <summary>
        /// The extension of filePath becomes part of the remote name and therefore of the checksum,
        /// so the same GUID with .png and .jpg gives two separate entries.
        /// </summary>
        public Boolean ResourceSync(Guid checksum, String filePath, Boolean checkOnline)
        {
            return RemoteDataSync(checksum, FileType.RESOURCE, filePath, checkOnline);
        }

        public Boolean SubtitleSync(Guid checksum, String filePath, Boolean checkOnline)
        {
            return RemoteDataSync(checksum, FileType.SUBTITLE, filePath, checkOnline);
        }

        /// <summary>
        /// Adds or refreshes the entry for identifier and writes its bucket back. Load, optional
        /// create and save are three separate calls, each taking the bucket lock on its own; no
        /// single lock spans all three.
        /// </summary>
        public void SaveDataSyncInfoToXml(String identifier)
        {
            try
            {
                String xmlFilePath = GetFileSyncXmlFilePath(identifier);
                // Null identifiers and identifiers of two characters or fewer have no bucket, so
                // the call does nothing.
                if (String.IsNullOrEmpty(xmlFilePath))
                    return;

                XDocument document = null;
                document = LoadXDocument(xmlFilePath);
                if (document == null)
                    document = CreateXDocument(xmlFilePath);

                XElement root = document.Root;
                XNamespace ns = root.GetDefaultNamespace();
                // Matching uses exact, case-sensitive equality of the Checksum text.
                XElement syncFileElement =
                    root.Descendants(ns + FILE_INFO_ELEMENT).Where(r => r.Element(ns + FILE_CHECKSUM_ELEMENT) != null && r.Element(ns + FILE_CHECKSUM_ELEMENT).Value == identifier)
                        .FirstOrDefault();
                if (syncFileElement == null)
                {
                    syncFileElement = new XElement(ns + FILE_INFO_ELEMENT);
                    syncFileElement.SetElementValue(ns + FILE_CHECKSUM_ELEMENT, identifier);
                    // UTC ticks are always positive, so the > 0 test in the query methods treats
                    // the new entry as synced.
                    syncFileElement.SetElementValue(ns + FILE_SYNC_TIME_ELEMENT, DateTime.UtcNow.Ticks);

                    // Inserts before the first entry whose checksum sorts after the identifier, so
                    // a file built only through this method stays ordered; String.Compare here
                    // uses the current culture. Example: with entries A1… and C3…, adding B2…
                    // lands before C3…, while adding D4… finds no such entry and is appended.
                    XElement insertBeforeElement = root.Descendants(ns + FILE_INFO_ELEMENT).Where(r => r.Element(ns + FILE_CHECKSUM_ELEMENT) != null && String.Compare(identifier, r.Element(ns + FILE_CHECKSUM_ELEMENT).Value) < 0).FirstOrDefault();
                    if (insertBeforeElement != null)
                    {
                        insertBeforeElement.AddBeforeSelf(syncFileElement);
                    }
                    else
                    {
                        root.Add(syncFileElement);
                    }
                }
                else
                {
                    // For an existing entry only the sync time changes; the checksum is rewritten
                    // with the same value.
                    syncFileElement.SetElementValue(ns + FILE_CHECKSUM_ELEMENT, identifier);
                    syncFileElement.SetElementValue(ns + FILE_SYNC_TIME_ELEMENT, DateTime.UtcNow.Ticks);
                }

                SaveDocument(document, xmlFilePath);
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                // A thread abort is passed on rather than swallowed by the general catch below;
                // every other error is logged and the save is skipped.
                throw ex;
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{62225DFC-BF8E-4EF4-B813-95D7695B4930}");
            }
        }
        
        /// <summary>
        /// Hashes the identifier the same way as IsDataSync with a location before saving, so both
        /// address the same entry.
        /// </summary>
        public void SaveDataSyncInfoToXml(String identifier, DataLocations location)
        {
            String xmlIdentifier = GetXmlIdentifier(identifier, location);
            SaveDataSyncInfoToXml(xmlIdentifier);
        }

        /// <summary>
        /// Remove xml nodes
        /// </summary>
        public void RemoveDataSyncInfo(String identifier)
        {
            try
            {
                String xmlFilePath = GetFileSyncXmlFilePath(identifier);
                if (String.IsNullOrEmpty(xmlFilePath))
                    return;

                // A missing file means there is nothing to remove, so no file is created.
                XDocument document = LoadXDocument(xmlFilePath);
                if (document == null)
                {
                    return;
                }

                XElement root = document.Root;
                if (root == null)
                {
                    return;
                }
                XNamespace ns = root.GetDefaultNamespace();

                // ToArray copies the matches first, because removing elements while enumerating
                // Descendants would disturb the iteration; every entry with the identifier is
                // removed, duplicates included.
                foreach (var file in root.Descendants(ns + FILE_INFO_ELEMENT).Where(r => r.Element(ns + FILE_CHECKSUM_ELEMENT) != null && r.Element(ns + FILE_CHECKSUM_ELEMENT).Value == identifier).ToArray())
                {
                    file.Remove();
                }

                // The file is written back even when no entry matched.
                SaveDocument(document, xmlFilePath);
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{C6C1E90F-391B-43ba-8134-F18D7B382A5C}");
            }
        }

        /// <summary>
        /// Uses the same location hashing as the location overload of SaveDataSyncInfoToXml, so the
        /// two overloads address the same entry.
        /// </summary>
        public void RemoveDataSyncInfo(String identifier, DataLocations location)
        {
            String xmlIdentifier = GetXmlIdentifier(identifier, location);
            RemoveDataSyncInfo(xmlIdentifier);
        }

        /// <summary>
        /// Asks the home service whether the identifier is available at the location, using the
        /// current user's credentials. Unlike most methods here, it throws instead of logging when
        /// the user or home service is missing.
        /// </summary>
        public Boolean GetDataAzureAvailableStatus(String identifier, DataLocations location)
        {
            String userName = null;
            String passsword = null;

            CvHomeUser user = this.GetService<CvHomeUser>();
            if (user == null)
                throw new System.Exception("no user info is provided.");

            userName = user.UserName;
            passsword = user.Password;

            CvHomeAdmin homeService = this.GetService<CvHomeAdmin>();
            if (homeService == null)
                throw new System.Exception("no home service provider is provided.");

            return homeService.IsDataAvailableInAzureInThread(userName, passsword, location, identifier);
        }

        /// <summary>
        /// Returns the stored sync time in ticks, or 0 in each of these cases: no bucket path, no
        /// file, no root, no matching entry, no SyncDate, an unparsable value, or a logged error.
        /// Callers in this class only test whether the result is above 0.
        /// </summary>
        public long GetDataSyncInfoFromXml(String identifier)
        {
            try
            {
                String xmlFilePath = GetFileSyncXmlFilePath(identifier);
                if (String.IsNullOrEmpty(xmlFilePath))
                    return 0;

                XDocument document = LoadXDocument(xmlFilePath);
                if (document == null)
                {
                    return 0;
                }

                XElement root = document.Root;
                if (root == null)
                {
                    return 0;
                }
                XNamespace ns = root.GetDefaultNamespace();

                // Only the first entry with the identifier is read; any duplicates after it are
                // ignored.
                XElement targetFileReord = root.Descendants(ns + FILE_INFO_ELEMENT).Where(r => r.Element(ns + FILE_CHECKSUM_ELEMENT) != null && r.Element(ns + FILE_CHECKSUM_ELEMENT).Value == identifier).FirstOrDefault();
                if (targetFileReord != null)
                {
                    XElement fileSyncTimeElement = targetFileReord.Element(ns + FILE_SYNC_TIME_ELEMENT);
                    if (fileSyncTimeElement != null)
                    {
                        Int64 fileSyncTime = 0;
                        if (Int64.TryParse(fileSyncTimeElement.Value, out fileSyncTime))
                        {
                            return fileSyncTime;
                        }
                    }
                }
                return 0;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{6DF22111-0D1D-4b9d-BE06-CA7916B571E4}");
                return 0;
            }
        }

        /// <summary>
        /// Returns the uppercased Md5CalcStr hash of the seed from GetImageCheckSumSeed. A missing
        /// path or file makes the seed method throw; this is logged here and null is returned.
        /// </summary>
        public String CreateCoverImageIdentifier(Guid recordGuid, String filePath)
        {
            String coverImageChecksum = null;
            String coverImagePublicFileName = null;

            try
            {
                coverImagePublicFileName = GetImageCheckSumSeed(recordGuid, filePath);
                if (!String.IsNullOrEmpty(coverImagePublicFileName))
                {
                    coverImageChecksum = this.GetService<CvCalculator>().Md5CalcStr(coverImagePublicFileName).ToUpper();
                }
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{DBE644F2-D642-4154-8A1B-0EBD3B5029B0}");
            }

            return coverImageChecksum;
        }

        private String GetSyncFileDirPath(String binaryDirPath)
        {
            // Plain concatenation, so binaryDirPath needs a trailing backslash; for example,
            // C:\App\ gives C:\App\Cache\Common\File Sync\.
            return String.Format("{0}{1}{2}", binaryDirPath, @"Cache\", SYNC_FILE_DIR_NAME);
        }

        /// <summary>
        /// Returns null when the file name doesn't match the pattern or its key is not one of the
        /// 256 hex pairs, e.g. SyncFile_G1.xml; the callers then fall back to unlocked access.
        /// </summary>
        private static SyncRootInfo GetSyncRootInfo(String filePath)
        {
            String fileName = Path.GetFileName(filePath);
            Match match = FileSyncManager.xmlRegex.Match(fileName);
            if (match.Success)
            {
                String key = match.Groups["key"].Value;
                if (FileSyncManager.syncRoots.ContainsKey(key))
                    return FileSyncManager.syncRoots[key];
            }
            return null;
        }

        /// <summary>
        /// Holds the bucket lock only while the base class reads the file; try/finally returns
        /// access even when the read throws.
        /// </summary>
        protected override XDocument LoadXDocument(string filePath)
        {
            XDocument document = null;
            SyncRootInfo rootInfo = GetSyncRootInfo(filePath);
            if (rootInfo != null)
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref rootInfo.AccessLock);
                    document = base.LoadXDocument(filePath);
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref rootInfo.AccessLock);
                }
            }
            else
            {
                document = base.LoadXDocument(filePath);
            }
            return document;
        }

        /// <summary>
        /// Applies the same locking as LoadXDocument around the base creation of a new bucket file.
        /// </summary>
        protected override XDocument CreateXDocument(string filePath)
        {
            XDocument document = null;
            SyncRootInfo rootInfo = GetSyncRootInfo(filePath);
            if (rootInfo != null)
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref rootInfo.AccessLock);
                    document = base.CreateXDocument(filePath);
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref rootInfo.AccessLock);
                }
            }
            else
            {
                document = base.CreateXDocument(filePath);
            }
            return document;
        }

        /// <summary>
        /// Applies the same locking around the base write, so saves and loads of one bucket share
        /// one lock word.
        /// </summary>
        protected override void SaveDocument(XDocument doc, string filePath)
        {
            SyncRootInfo rootInfo = GetSyncRootInfo(filePath);
            if (rootInfo != null)
            {
                try
                {
                    ThreadSafeAccessor.AcquireAccess(ref rootInfo.AccessLock);
                    base.SaveDocument(doc, filePath);
                }
                finally
                {
                    ThreadSafeAccessor.ReturnAccess(ref rootInfo.AccessLock);
                }
            }
            else
            {
                base.SaveDocument(doc, filePath);
            }
        }

        /// <summary>
        /// Returns true when the upload-location query gives null, or a PutInfo with no URL and no
        /// headers; any URL or any header gives false.
        /// </summary>
        private Boolean GetDataSyncInfoFromRemoteServer(String identifier)
        {
            CvHomeUser user = this.GetService<CvHomeUser>();
            CvHomeAdmin homeService = this.GetService<CvHomeAdmin>();
            PutInfo putInfo = homeService.SyncLybraryServerVideoUploadLocation(user.UserName, user.Password, identifier);
            if (putInfo != null)
            {
                if (String.IsNullOrEmpty(putInfo.Url) == false ||
                    (putInfo.Headers != null && putInfo.Headers.Length > 0))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Sends a HEAD request through the configured proxy: a 2xx status gives true and any other
        /// returned status gives false. A WebException carrying a 404 response gives false, and any
        /// other WebException is rethrown to the caller.
        /// </summary>
        private Boolean RemoteDataExists(Uri dataUri)
        {
            IWebProxy proxy = this.GetService<IWebProxy>();
            HttpWebRequest request = WebRequestUtil.CreateRequest(dataUri.AbsoluteUri, "HEAD", proxy);
            try
            {
                using (HttpWebResponse response = (request.GetResponse() as HttpWebResponse))
                {
                    int statusCode = (int)response.StatusCode;
                    //Success
                    if (statusCode >= 200 && statusCode < 300)
                    {
                        return true;
                    }
                    return false;
                }
            }
            catch (WebException ex)
            {
                if (ex.Response != null && (ex.Response as HttpWebResponse).StatusCode == HttpStatusCode.NotFound)
                {
                    return false;
                }
                throw ex;
            }
        }

        /// <summary>
        /// Asks the home service whether the item exists for the GUID. COVER_IMAGE performs no
        /// check and stays false, while a missing service or any exception is logged and also gives
        /// false.
        /// </summary>
        private Boolean RemoteDataExists(Guid recordGuid, FileType fileType, String extension)
        {
            Boolean isExistedOnline = false;

            IWebProxy proxy = null;
            CvHomeAdmin syncHelper = null;
            try
            {
                proxy = this.GetService<IWebProxy>();
                syncHelper = this.GetService<CvHomeAdmin>();

                if (syncHelper != null)
                {
                    // The proxy is assigned to the service object before each check, so every
                    // check uses the current IWebProxy service.
                    syncHelper.Proxy = proxy;
                    switch (fileType)
                    {
                        case FileType.COVER_IMAGE:
                            break;
                        case FileType.CHAPTER_IMAGE:
                            {
                                isExistedOnline = syncHelper.SyncLybraryServerUploadChapterThumbnailCheck(recordGuid.ToUpper());
                            }
                            break;
                        case FileType.RESOURCE:
                            {
                                isExistedOnline = syncHelper.SyncLybraryServerUploadResourceCheck(recordGuid.ToUpper(), extension);
                            }
                            break;
                        case FileType.SUBTITLE:
                            {
                                isExistedOnline = syncHelper.SyncLybraryServerUploadSubtitleCheck(recordGuid.ToUpper());
                            }
                            break;
                        default:
                            LoggerManager<CvLogger>.RecordMessage(null, "Unknown data type while checking sync status to remote server", "{98588D33-1B9B-404B-8AAE-9B5BDB54FDA1}");
                            return false;
                    }
                }
                else
                {
                    LoggerManager<CvLogger>.RecordMessage(null, "No home service is available", "{F011C4ED-DFB7-43B4-8962-D7CFAA9331AC}");
                }
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{90B6D137-1794-4811-A2B7-288EF6D172F4}");
            }

            return isExistedOnline;
        }

        private Boolean IsCoverImageExistedInOnline(Guid recordGuid, String identifier)
        {
            Boolean isExistedOnline = false;

            try
            {
                IWebProxy proxy = this.GetService<IWebProxy>();
                CvHomeAdmin syncHelper = this.GetService<CvHomeAdmin>();
                CvHomeUser user = this.GetService<CvHomeUser>();

                if (syncHelper != null)
                {
                    String userName = null;
                    String password = null;
                    // Missing user info is not treated as an error; null user name and password
                    // are passed on.
                    if (user != null)
                    {
                        userName = user.UserName;
                        password = user.Password;
                    }
                    syncHelper.Proxy = proxy;
                    isExistedOnline = syncHelper.SyncLybraryServerUploadCoverImageCheckV2(userName, password, recordGuid.ToUpper(), identifier);
                }
                else
                {
                    LoggerManager<CvLogger>.RecordMessage(null, "No home service is available", "{4978813A-4954-436F-9A7C-AD7A9AD5B4C1}");
                }
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, String.Format("Failed to verify if the cover image exists in Online. Video Checksum: {0}; Image Checksum: {1}", recordGuid.ToUpper(), identifier), "{F58959BF-F729-4937-A1D7-B39ACA90FD6C}");
            }

            return isExistedOnline;
        }

        /// <summary>
        /// Caches under the MD5 of the absolute URI and probes that URI with the HEAD request; a
        /// missing calculator throws instead of being logged.
        /// </summary>
        private Boolean RemoteDataSync(Uri dataUri, Boolean checkOnline)
        {
            CvCalculator calculator = this.GetService<CvCalculator>();
            if (calculator == null)
                throw new System.Exception("no calculator service is provided.");

            String checksum = calculator.Md5CalcStr(dataUri.AbsoluteUri);
            if (GetDataSyncInfoFromXml(checksum) > 0)
            {
                return true;
            }
            else
            {
                if (checkOnline)
                {
                    if (RemoteDataExists(dataUri))
                    {
                        SaveDataSyncInfoToXml(checksum);
                        return true;
                    }
                }

                return false;
            }
        }

        /// <summary>
        /// Shared path for the four file kinds. It builds the remote URI and derives the checksum,
        /// answers from the cache, and, when checkOnline is set, asks the service and caches a
        /// positive answer. Any exception, including those GetImageCheckSumSeed throws for a
        /// missing file, is logged and yields false.
        /// </summary>
        private Boolean RemoteDataSync(Guid recordGuid, FileType fileType, String filePath, Boolean checkOnline)
        {
            Boolean isSync = false;
            String checksum = null;
            String extension = null;
            Uri uri = null;

            try
            {
                switch (fileType)
                {
                    case FileType.COVER_IMAGE:
                        {
                            uri = GetCoverImageUri(recordGuid);
                        }
                        break;
                    case FileType.CHAPTER_IMAGE:
                        {
                            uri = GetThumbnailUri(recordGuid);
                        }
                        break;
                    case FileType.RESOURCE:
                        {
                            extension = Path.GetExtension(filePath);
                            uri = GetResourceUri(recordGuid, extension);
                        }
                        break;
                    case FileType.SUBTITLE:
                        {
                            extension = Path.GetExtension(filePath);
                            uri = GetSubtitleUri(recordGuid, extension);
                        }
                        break;
                    default:
                        LoggerManager<CvLogger>.RecordMessage(null, "Unknown data type while initializing the sync status check", "{58545593-8C44-48D8-ACB7-DFE7D30BC3A4}");
                        return false;
                }

                if (uri != null)
                {
                    CvCalculator calculator = this.GetService<CvCalculator>();

                    if (calculator != null)
                    {
                        // Cover images hash the file seed, so a changed file gets a new checksum
                        // and no longer reads as synced; the other kinds hash the URI, which
                        // depends only on the GUID and extension.
                        if (fileType == FileType.COVER_IMAGE)
                        {
                            String coverImagePublicFileName = GetImageCheckSumSeed(recordGuid, filePath);
                            if (!String.IsNullOrEmpty(coverImagePublicFileName))
                            {
                                checksum = calculator.Md5CalcStr(coverImagePublicFileName);
                            }
                        }
                        else
                        {
                            // Example: a subtitle with GUID g and path x.srt hashes the absolute
                            // URI of SubtitleBaseUri plus CVS_, g and .srt, and the first two
                            // characters of that hash select the bucket.
                            checksum = calculator.Md5CalcStr(uri.AbsoluteUri);
                        }

                        if (GetDataSyncInfoFromXml(checksum) > 0)
                        {
                            isSync = true;
                        }
                        else if (checkOnline)
                        {
                            // For COVER_IMAGE, RemoteDataExists returns false without asking, so
                            // here a cover image reads as synced only through an existing cache
                            // entry.
                            if (RemoteDataExists(recordGuid, fileType, extension))
                            {
                                SaveDataSyncInfoToXml(checksum);
                                isSync = true;
                            }
                        }
                    }
                    else
                    {
                        LoggerManager<CvLogger>.RecordMessage(null, "No checksum calculator service is available", "{57C2A200-41F6-453D-906B-E66CBB4C545C}");
                    }
                }
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{1EB76A8F-1849-4D0F-BE5A-1101DFF2FC43}");
            }

            return isSync;
        }

        private Uri GetCoverImageUri(Guid recordGuid)
        {
            // The name is CVCI_, then the result of ToUpper on the GUID, then .jpg, resolved
            // against the cover image base.
            String coverImgName = String.Format("{0}{1}{2}", "CVCI_", recordGuid.ToUpper(), ".jpg");
            return new Uri(CoverImageBaseUri, coverImgName);
        }

        private Uri GetThumbnailUri(Guid checksum)
        {
            String chapterImgName = String.Format("{0}{1}{2}", "CVCH_", checksum.ToUpper(), ".jpg");
            return new Uri(ThumbnailBaseUri, chapterImgName);
        }

        private Uri GetResourceUri(Guid checksum, String extension)
        {
            // The extension comes from Path.GetExtension and includes the leading dot, so .pdf
            // gives CVR_…pdf; a path without an extension adds nothing after the GUID.
            String resourceFileName = String.Format("{0}{1}{2}", "CVR_", checksum.ToUpper(), extension);
            return new Uri(ResourceBaseUri, resourceFileName);
        }

        private Uri GetSubtitleUri(Guid checksum, String extension)
        {
            String srtFileName = String.Format("{0}{1}{2}", "CVS_", checksum.ToUpper(), extension);
            return new Uri(SubtitleBaseUri, srtFileName);
        }

        private String GetFileSyncXmlFilePath(String fileChecksum)
        {
            try
            {
                // Needs at least three characters, and the first two, uppercased, pick the bucket.
                // For example, checksum 3fa9… gives SyncFile_3F.xml in the sync directory, while
                // 3f or null gives null, which every caller treats as no cache.
                if (fileChecksum == null || fileChecksum.Length <= 2)
                    return null;
                return String.Format("{0}{1}{2}.xml", syncFileDirPath, SYNC_FILE_XML_PREFIX, fileChecksum.Substring(0, 2).ToUpper());
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{B0EDB357-D41D-46d3-9672-5721FB790DE4}");
                return null;
            }
        }
        
        private String GetXmlIdentifier(String identifier, DataLocations location)
        {
            String result = null;

            CvCalculator calculator = this.GetService<CvCalculator>();
            // WMV_300 keeps the identifier as is; other locations hash the identifier, an
            // underscore and the enum name, so abc with a location named X hashes abc_X.
            if (location == DataLocations.WMV_300)
            {
                result = identifier;
            }
            else
            {
                result = calculator.Md5CalcStr(String.Format("{0}_{1}", identifier, location.ToString()));
            }

            return result;
        }

        /// <summary>
        /// Describes the source file by GUID, byte length and last write time in UTC down to the
        /// millisecond, so changing the file's size or write time changes the seed. It throws
        /// ArgumentException for an empty path and FileNotFoundException for a missing file.
        /// </summary>
        private String GetImageCheckSumSeed(Guid recordGuid, String filePath)
        {
            if (String.IsNullOrEmpty(filePath))
            {
                throw new ArgumentException("no source file path is provided.");
            }

            if (File.Exists(filePath) == false)
            {
                throw new FileNotFoundException("cannot find source file.", filePath);
            }

            FileInfo fileInfo = new FileInfo(filePath);
            DateTime utc = fileInfo.LastWriteTimeUtc;
            return String.Format("{0}|coverimage::length:{1},year:{2},month:{3},day:{4},hour:{5},minitue:{6},second:{7},millisecond:{8}", recordGuid.ToString(), fileInfo.Length, utc.Year, utc.Month, utc.Day, utc.Hour, utc.Minute, utc.Second, utc.Millisecond);
        }

        #region Obsolete methods

        /// <summary>
        /// The true flag makes any call a compile error; the body forwards with WMV_300 to the
        /// three-argument overload.
        /// </summary>
        [Obsolete("Use bool IsDataSync(string identifier) or bool IsDataSync(string identifier, bool checkOnline, DataLocations location) instead.", true)]
        public Boolean IsDataSync(String identifier, Boolean checkOnline)
        {
            return IsDataSync(identifier, checkOnline, DataLocations.WMV_300);
        }

        [Obsolete("GetDataAzureAvailableStatus & SaveDataSyncInfoToXml, or IsDataSync instead.", true)]
        public Boolean UpdateFileStatusInCloud(String identifier, DataLocations location)
        {
            Boolean isSync = false;

            // Only WMV_300 is checked on the server; for other locations nothing is queried and
            // false is returned.
            if (location == DataLocations.WMV_300)
            {
                isSync = GetDataSyncInfoFromRemoteServer(identifier);
            }

            if (isSync)
            {
                String xmlIdentifier = GetXmlIdentifier(identifier, location);
                SaveDataSyncInfoToXml(xmlIdentifier);
            }

            return isSync;
        }

        /// <summary>
        /// This method has no use. It hasn't been tested well.
        /// </summary>
        [Obsolete("This method has no use. It hasn't been tested well.", true)]
        private PutInfo GetDataPutInfoFromRemoteServer(String identifier, DataLocations location, long size)
        {
            CvHomeUser user = this.GetService<CvHomeUser>();
            CvHomeAdmin homeService = this.GetService<CvHomeAdmin>();
            // Passes location and size to the V2 upload-location query and returns its PutInfo
            // unchanged.
            PutInfo putInfo = homeService.SyncLybraryServerVideoUploadLocationV2InThread(user.UserName, user.Password, identifier, location, size);

            return putInfo;
        }

        /// <summary>
        /// XmlDocument form of SaveDataSyncInfoToXml, working through XPath queries with the
        /// namespace prefix that LoadXmlDocument reports.
        /// </summary>
        [Obsolete("Use SaveDataSyncInfoToXml instead.", true)]
        public void SaveDataSyncInfoToXmlDoc(String identifier)
        {
            String xmlFilePath = null;
            String prefix = null;
            XmlDocument xmlDoc = null;
            XmlNamespaceManager nsmgr = null;
            XmlElement fileSyncElement = null;
            XmlElement rootElement = null;
            try
            {
                xmlFilePath = GetFileSyncXmlFilePath(identifier);
                if (xmlFilePath == null || xmlFilePath.Length == 0)
                    return;

                // LoadXmlDocument supplies the document, a namespace manager and the prefix bound
                // to the document's namespace; a null document ends the call.
                LoadXmlDocument(xmlFilePath, null, out xmlDoc, out nsmgr, out prefix);
                if (xmlDoc == null)
                    return;

                //Find existing
                fileSyncElement = (XmlElement)xmlDoc.SelectSingleNode(String.Format("/{0}:{1}/{0}:{2}[./{0}:{3}='{4}']",
                    prefix, ROOT_ELEMENT, FILE_INFO_ELEMENT, FILE_CHECKSUM_ELEMENT, identifier), nsmgr);

                rootElement = xmlDoc.DocumentElement;
                if (fileSyncElement == null)
                {
                    XmlElement newElement = xmlDoc.CreateElement(FILE_INFO_ELEMENT, rootElement.NamespaceURI);
                    newElement.AppendChild(xmlDoc.CreateElement(FILE_CHECKSUM_ELEMENT, rootElement.NamespaceURI)).InnerText = identifier;
                    newElement.AppendChild(xmlDoc.CreateElement(FILE_SYNC_TIME_ELEMENT, rootElement.NamespaceURI)).InnerText = DateTime.Now.Ticks.ToString();


                    // Compiles a strcmp call with a custom StringContext so that each existing
                    // Checksum value can be compared against the identifier, with ignoreCase
                    // passed as true.
                    XPathNavigator docNavigator = xmlDoc.CreateNavigator();
                    XsltArgumentList args = new XsltArgumentList();
                    args.AddParam("cmpr2", String.Empty, identifier);
                    args.AddParam("ignoreCase", String.Empty, true);

                    XPathExpression compareExp = docNavigator.Compile("strcmp(string(.), $cmpr2, $ignoreCase)");
                    StringContext strCmpContext = new StringContext((NameTable)xmlDoc.NameTable, args);
                    compareExp.SetContext(strCmpContext);

                    XPathNodeIterator iterator = docNavigator.Select(String.Format("//{0}:{1}/{0}:{2}/{0}:{3}", prefix, ROOT_ELEMENT, FILE_INFO_ELEMENT, FILE_CHECKSUM_ELEMENT), nsmgr);
                    XmlNode insertBeforeNode = null;
                    // Walks the Checksum nodes in document order and stops at the first one for
                    // which strcmp evaluates above 0, taking its parent FileSync as the insertion
                    // point; the loop also ends at the first node not backed by an XmlNode.
                    while (iterator.MoveNext()
                        && iterator.Current is IHasXmlNode)
                    {
                        if ((double)iterator.Current.Evaluate(compareExp) > 0)
                        {
                            XmlElement insertBeforeElement = (XmlElement)(((IHasXmlNode)iterator.Current).GetNode());
                            if (insertBeforeElement.ParentNode == null)
                                break;

                            insertBeforeNode = insertBeforeElement.ParentNode;
                            break;
                        }
                    }

                    // With no insertion point the reference node is null, and XmlNode.InsertBefore
                    // then appends the new entry at the end of the root.
                    rootElement.InsertBefore(newElement, insertBeforeNode);
                }
                else
                {
                    XmlNode fileChecksumNode = fileSyncElement.SelectSingleNode(String.Format("./{0}:{1}", prefix, FILE_CHECKSUM_ELEMENT), nsmgr);
                    if (fileChecksumNode == null)
                        fileChecksumNode = xmlDoc.CreateElement(FILE_CHECKSUM_ELEMENT, rootElement.NamespaceURI);
                    fileChecksumNode.InnerText = identifier;

                    XmlNode fileSyncTimeNode = fileSyncElement.SelectSingleNode(String.Format("./{0}:{1}", prefix, FILE_SYNC_TIME_ELEMENT), nsmgr);
                    if (fileSyncTimeNode == null)
                        fileSyncTimeNode = xmlDoc.CreateElement(FILE_SYNC_TIME_ELEMENT, rootElement.NamespaceURI);
                    // This form stores local time ticks from DateTime.Now, where
                    // SaveDataSyncInfoToXml stores UTC ticks.
                    fileSyncTimeNode.InnerText = DateTime.Now.Ticks.ToString();
                }

                SaveXmlDocument(xmlFilePath, null, xmlDoc);
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (System.Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{A5F687F1-49B4-4fc5-B90C-84ED8E5CB29B}");
            }
        }

        #endregion
    }
}
