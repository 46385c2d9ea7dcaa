/*
 * Holds one record's deletion status for data-contract serialization, mapping the id, readiness
 * flag, deletion flag and result to the member names given in the attributes.
 */
using System.Runtime.Serialization;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion.Data
{
    //"recordResult":{"id":666,"readyToDelete":true/false,"deleted":true/false}
    [DataContract(Name = "recordResult")]
    class RecordResultData
    {
        [DataMember(Name = "id")]
        public int Id
        {
            get;
            set;
        }

        [DataMember(Name = "readyToDelete")]
        public bool BinaryReadyToDelete
        {
            get;
            set;
        }

        [DataMember(Name = "deleted")]
        public bool BinaryDeleted
        {
            get;
            set;
        }

        /// <summary>
        /// Result is the only member not in the sample payload above. When it is missing from
        /// input, deserialization leaves it unset.
        /// </summary>
        [DataMember(Name = "result")]
        public LibraryContentDeletionRecordResult Result
        {
            get;
            set;
        }        
    }
}
