using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms.Controller
{
    /// <summary>
    /// Fills a RecordDetails from the library record and the sync state kept by 029: title and
    /// series, the ElvaRia Online links (HomeURL, HomeEmbeddedLink), the ElvaRia Wireless links
    /// (when every chapter is in the local cache), whether every chapter has a WMV encoding, one
    /// ChapterDetails per chapter (with its backup file), and the mobile and tablet versions of an
    /// online record. The record is read through the ICvdbReader service when the provider has one,
    /// else from the library database (CvState.DatabaseFilePath).
    /// </summary>
    class ModelInitializer : IServiceProvider, IDisposable
    {
        private readonly ServiceContainer services;

        public ModelInitializer(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            return this.services.GetService(serviceType);
        }

        public void Dispose()
        {
            this.services.Dispose();
        }

        /// <summary>
        /// Reads a library record into the package: through the provider's ICvdbReader, else from
        /// the library database.
        /// </summary>
        internal static void ReadRecord(IServiceProvider provider, ClkPackage package, int recordId)
        {
            ICvdbReader reader = provider == null ? null : provider.GetService<ICvdbReader>();
            if (reader != null)
                package.ReadLibraryRecord(recordId, reader);
            else
                package.ReadLibraryRecord(false, recordId, CvState.DatabaseFilePath, CvState.BinaryDataDirPath, CvState.CacheDataDirPath);
        }

        /// <summary>
        /// The WMV encoding of a chapter made by the encoding service.
        /// </summary>
        internal static string GetWmvFilePath(string checksum)
        {
            return string.Format(@"{0}Cache\Converted Files\{1}.wmv", CvState.BinaryDataDirPath, checksum);
        }

        /// <summary>
        /// Throws LibraryRecordException when the record does not exist.
        /// </summary>
        public void InitializeRecordInfo(int recordId, RecordDetails record)
        {
            using (var package = new ClkPackage())
            {
                ReadRecord(this, package, recordId);
                if (package.ID <= 0)
                    throw new LibraryRecordException(string.Format("The video {0} cannot be found in the library.", recordId)) { RecordId = recordId };

                var cvdbRecord = (CvdbRecord)package;
                record.ID = package.ID;
                record.Title = cvdbRecord.Title;
                record.Series = package.Series == null ? string.Empty : (package.Series.Name ?? string.Empty);
                record.LicensedByElvaRia = package.LicensedByElvaRia;
                record.MediaObjectType = cvdbRecord.Package_Type;
                record.HomeLink = cvdbRecord.HomeDirectLink;
                record.HomeEmbeddedLink = cvdbRecord.HomeHtmlLink;

                List<ClkPackage.Chapter> chapters = package.Chapters.OrderBy(c => c.Number).ToList();
                record.EncodedInWmv = chapters.Count > 0 && chapters.All(c => File.Exists(GetWmvFilePath(c.Checksum)));

                bool cached = chapters.Count > 0 && chapters.All(c => File.Exists(FilePathFinder.GetCachedFilePath(CvState.CacheDataDirPath, c.Checksum, DataLocations.ALL)));
                using (var linkController = new LinkController())
                {
                    record.WirelessLink = cached ? linkController.GenerateWirelessLink(package.ID, LinkType.Direct) : null;
                    record.WirelessEmbeddedLink = cached ? linkController.GenerateWirelessLink(package.ID, LinkType.LINKFLAG_WIRELESS_EMBED) : null;
                }

                record.Chapters = this.CreateChapters(record, chapters);

                if (record.EncodedInHome)
                {
                    this.InitializeMobileAndTablet(package, record, chapters);
                }
                else
                {
                    record.MobileInfo = null;
                    record.TabletInfo = null;
                }

                record.Status = RecordDetails.RecordStatuses.Draft;
            }
        }

        private Dictionary<int, ChapterDetails> CreateChapters(RecordDetails record, List<ClkPackage.Chapter> chapters)
        {
            FileBackupManager.BinaryDataDirPath = CvState.BinaryDataDirPath;
            var details = new Dictionary<int, ChapterDetails>();
            using (var backupManager = new FileBackupManager())
            {
                int number = 0;
                foreach (ClkPackage.Chapter chapter in chapters)
                {
                    number++;
                    string backupFilePath = null;
                    try
                    {
                        backupFilePath = string.IsNullOrEmpty(CvState.BinaryDataDirPath) ? null : backupManager.FindBackupFilePath(chapter.Checksum);
                    }
                    catch (IOException)
                    {
                    }
                    details[chapter.ID] = new ChapterDetails
                    {
                        ID = chapter.ID,
                        Number = chapter.Number > 0 ? chapter.Number : number,
                        Title = chapter.Title,
                        RecordInfo = record,
                        BackupFilePath = backupFilePath
                    };
                }
            }
            return details;
        }

        /// <summary>
        /// The mobile version goes to the MP4 tier nearest the record's height, the tablet version
        /// to MP4_1080 and only for records of 1080 lines or more; each counts as encoded once its
        /// files are recorded as synced for that location.
        /// </summary>
        private void InitializeMobileAndTablet(ClkPackage package, RecordDetails record, List<ClkPackage.Chapter> chapters)
        {
            var resolver = this.GetService<RecordResolutionResolver>();
            var syncManager = this.GetService<RecordSyncManager>();
            string[] checksums = chapters.Select(c => c.Checksum).ToArray();
            if (resolver == null || syncManager == null || checksums.Length == 0)
                return;
            try
            {
                int resolution = resolver.GetMaxResolution(package);
                DataLocations mobileLocation = resolver.GetDataLocationByResolutionForMobile(resolution);
                DataLocations tabletLocation = resolver.GetDataLocationByResolutionForTablet(resolution);
                record.MobileInfo = new MobileInfo
                {
                    MaxResolution = resolution,
                    DataDestination = mobileLocation,
                    Encoded = syncManager.IsRecordFileSync(record.ID, checksums, mobileLocation)
                };
                record.TabletInfo = new TabletInfo
                {
                    MaxResolution = resolution,
                    DataDestination = tabletLocation,
                    Eligible = resolution >= RecordResolutionResolver.TABLET_RESOLUTION_2015
                               && syncManager.IsRecordFileEligibleForSync(record.ID, checksums, tabletLocation),
                    Encoded = syncManager.IsRecordFileSync(record.ID, checksums, tabletLocation)
                };
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{3C1E8F2A-5B64-4D0E-9A71-2F6B8D4C1E93}");
            }
        }
    }
}
