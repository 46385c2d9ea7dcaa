/*
 * A data-contract person with id, email and display name, used as the requester on RecordContent
 * and TransactionDetails.
 */
namespace ElvaRia.Library.DownloadService
{
    [System.Runtime.Serialization.DataContract]
    public class Person
    {
        [System.Runtime.Serialization.DataMember]
        public string Id { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Email { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DisplayName { get; set; }
  }
}
