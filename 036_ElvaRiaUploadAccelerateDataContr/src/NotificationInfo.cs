using System;
using System.Runtime.Serialization;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>
	/// Class that provides information on the Windows Service that is instructed to send back a notification.
	/// </summary>
	[DataContract]
	public class NotificationInfo
	{
		/// <summary>
		/// Identifies the client the notification is sent back to.
		/// </summary>
		[DataMember]
		public Guid ClientID { get; set; }
		/// <summary>Stamp of data that should be returned with the event.</summary>
		[DataMember]
		public Guid DataStamp { get; set; }
		/// <summary>Time of the original notification request.</summary>
		[DataMember]
		public DateTime Time { get; set; }
	}
}
