/*
 * One transaction on a record, serialized by data contract: its id, requester, time and message;
 * RecordContent and RecordTransaction each hold a list of these.
 */
using System;

namespace ElvaRia.Library.DownloadService
{
    [global::System.Runtime.Serialization.DataContract()]
    public class TransactionDetails
    {
        [System.Runtime.Serialization.DataMember]
        public string TransactionId { get; set; }

        [System.Runtime.Serialization.DataMember]
        public Person TransactionRequester { get; set; }

        [System.Runtime.Serialization.DataMember]
        public DateTime TransactionTime { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Message { get; set; }
    }
}
