/*
 * Decides from the files on disk whether a record gets cached home links, or loses its
 * cached-links status. GenerateLinks first checks for one cache file per chapter checksum. When
 * every file is there, it asks the inherited link controller for a URL and an embedded link,
 * stores each in CV_Videos, and then sets the HaveCachedLinks flag. Errors while creating links
 * are logged and returned as false.
 */
using System;
using System.IO;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms.Controller.Database
{
	class CacheLinkGenerator : LinkGenerator
    {
        /// <summary>
        /// Paths are built by plain concatenation, so CvState.BinaryDataDirPath must end with a
        /// backslash.
        /// </summary>
        string strCachedCoverDirPath;
        string strCachedVideoDirPath;
        string strCachedThumbnailDirPath;

        public CacheLinkGenerator(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            string cacheDirPath = string.Format("{0}{1}", CvState.BinaryDataDirPath, @"Cache\Home\");
            strCachedCoverDirPath = string.Format("{0}{1}", cacheDirPath, @"CoverImages\");
            strCachedVideoDirPath = string.Format("{0}{1}", cacheDirPath, @"Media\");
            strCachedThumbnailDirPath = string.Format("{0}{1}", cacheDirPath, @"Thumbnails\");
        }

        public override bool GenerateLinks(int intRecordId)
        {
            // Ids of zero or below are rejected before any file or database access.
            if (intRecordId <= 0) return false;

            // If any chapter is unconverted, the HaveCachedLinks flag is cleared so that it cannot
            // stay set from an earlier run.
            if (!this.AreAllFilesConverted(intRecordId))
            {
                this.RemoveCacheLinks(intRecordId);
                return false;
            }

            if (!this.CreateCacheLinks(intRecordId)) return false;
            return true;
        }

        bool AreAllFilesConverted(int intRecordId)
        {
            using (ClkPackage clkPackage = new ClkPackage())
            {
                clkPackage.ReadLibraryRecord(false, intRecordId, CvState.DatabaseFilePath, CvState.BinaryDataDirPath);
                // A record that fails to load, or has no chapters, counts as not converted.
                if (clkPackage.ID <= 0 || clkPackage.Chapters == null || clkPackage.Chapters.Count == 0) return false;

                foreach (ClkPackage.Chapter chapter in clkPackage.Chapters)
                {
                    // For checksum AB12 this looks for
                    // <BinaryDataDirPath>Cache\Home\Media\CV_AB12.cache; the first missing file
                    // ends the check.
                    string cachedFilePath = string.Format("{0}{1}{2}{3}",
                        this.strCachedVideoDirPath, "CV_", chapter.Checksum, ".cache"); ;

                    if (!File.Exists(cachedFilePath)) return false;
                }
            }

            return true;
        }

        bool CreateCacheLinks(int intRecordId)
        {
            const string METHOD_MARK = "{AD120381-A632-4e01-9BD6-D6C4C208CBEB}";
            try
            {
                // The URL is stored before the embedded link, and if either step fails the status
                // flag is left unset.
                if (!CreateAndSaveLink(intRecordId, LinkType.HomeURL, "HomeURL")) return false;
                if (!CreateAndSaveLink(intRecordId, LinkType.HomeEmbeddedLink, "HomeEmbeddedLink")) return false;
                
                using (var statusUpdater = new HomeStatusUpdater())
                {
                    if (!statusUpdater.UpdateHomeStatus(intRecordId, true, CvDbConstants.HomeStatus.HaveCachedLinks)) return false;
                }

                return true;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, METHOD_MARK);
                return false;
            }
        }

        void RemoveCacheLinks(int intRecordId)
        {
            using (var statusUpdater = new HomeStatusUpdater())
            {
                statusUpdater.UpdateHomeStatus(intRecordId, false, CvDbConstants.HomeStatus.HaveCachedLinks);
            }
        }

        bool CreateAndSaveLink(int recordId, LinkType linkType, string fieldName)
        {
            const string METHOD_MARK = "{745EBF89-2FBB-4fe4-8750-5D893D3448D7}";
            try
            {
                // LinkType is combined as flags to request the cached form of the given link kind.
                string linkUrl = this.hdlCtrlLink.GenerateWirelessLink(recordId, LinkType.Cached | linkType);
                if (string.IsNullOrEmpty(linkUrl)) return false;
                
                // The update only fills a null or empty column, so a stored link is kept. Quotes
                // are doubled, so a'b is written as 'a''b'. fieldName goes in unquoted, as a
                // column name.
                string strUpdateLink = string.Format("UPDATE CV_Videos SET {0} = '{1}' WHERE ID = {2} AND ({0} IS NULL OR {0} = '')",
                    fieldName, linkUrl.Replace("'", "''"), recordId);

                using (ElvaRiaPackageUtil.Database db = new ElvaRiaPackageUtil.Database(CvState.DatabaseFilePath))
                {
                    db.ExecuteNonQuery(strUpdateLink);
                }
                return true;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, METHOD_MARK);
                return false;
            }
        }

    }
}
