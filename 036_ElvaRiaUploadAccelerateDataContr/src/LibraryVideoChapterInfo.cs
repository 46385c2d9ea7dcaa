using System;
using System.Runtime.Serialization;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>
	/// Detailed video chapter information for library search and selection.
	/// </summary>
	[DataContract]
	public class LibraryVideoChapterInfo
	{
		/// <summary>Video record of this chapter.</summary>
		[DataMember]
		public LibraryVideoInfo Record { get; set; }

		/// <summary>ID of a library chapter.</summary>
		[DataMember]
		public int Id { get; set; }

		/// <summary>Number of a library chapter.</summary>
		[DataMember]
		public int Number { get; set; }
		
		/// <summary>Title of a library chapter.</summary>
		[DataMember]
		public string Title { get; set; }

		/// <summary>File size of a media file represented in this chapter.</summary>
		[DataMember]
		public long Size { get; set; }

		/// <summary>File extension of a media file represented in this chapter.</summary>
		[DataMember]
		public string Extension { get; set; }
		
		/// <summary>A checksum of a media file represented in this chapter.</summary>
		[DataMember]
		public Guid? Checksum { get; set; }
	}
}
