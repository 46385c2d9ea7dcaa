/*
 * Where a record is found, as returned by IRecordManager.GetRecordStatus: location flags plus the
 * working folder name, category path and library record id.
 */
namespace ElvaRia.Library.DownloadService
{
    [System.Runtime.Serialization.DataContract]
    public class RecordStatus
    {
        [System.Runtime.Serialization.DataMember]
        public RecordLocation Location { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string WorkingFolderName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CategoryPath { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int LibraryRecordId { get; set; }

    }
}
