using System;
using System.Runtime.Serialization;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>
	/// A video record for library video search and selection.
	/// </summary>
	[DataContract]
	public class LibraryVideoInfo
	{
		/// <summary>ID of a library video record.</summary>
		[DataMember]
		public Int32 Id { get; set; }
		
		/// <summary>Title of a library video record.</summary>
		[DataMember]
		public string Title { get; set; }
	}
}
