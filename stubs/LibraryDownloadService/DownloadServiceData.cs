// Data of the download-service stand-in (stands in for the library server's Push-To records, its
// working folder and library, and the online resources it relays): what the test or the README gives it.
using System.Collections.Generic;
using ElvaRia.Library.DownloadService;

namespace ElvaRia.Stubs.LibraryDownloadService
{
    public class DownloadServiceData
    {
        /// <summary>The records the service offers for download (GetNewRecords), matched by "ProductType_RemoteId".</summary>
        public List<RecordContent> Records { get; set; } = new List<RecordContent>();

        /// <summary>Where a record already is on the library server, by "ProductType_RemoteId"; absent means nowhere.</summary>
        public Dictionary<string, RecordStatus> Statuses { get; set; } = new Dictionary<string, RecordStatus>();

        /// <summary>The folder whose files GetRemoteResource hands out, by the last segment of the URI.</summary>
        public string ResourcesDirectory { get; set; }

        /// <summary>The working folder a finished download is put in.</summary>
        public string WorkingFolderName { get; set; } = "Downloads";

        /// <summary>How many percent a queued download gains on each GetRecordProgress call.</summary>
        public double ProgressStep { get; set; } = 50;
    }
}
