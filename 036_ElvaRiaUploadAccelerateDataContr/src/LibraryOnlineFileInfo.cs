using System;
using System.Linq;
using System.Runtime.Serialization;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>
	/// A class containing information about a media file stored within a Content Management System library.
	/// </summary>
	[DataContract]
	public class LibraryOnlineFileInfo
	{
		/// <summary>URI of a file.</summary>
		[DataMember]
		public Uri Uri { get; set; }
		/// <summary>MD5 checksum of a file.</summary>
		[DataMember]
		public Guid Checksum { get; set; }
		/// <summary>Size of a file in Bytes.</summary>
		[DataMember]
		public long Size { get; set; }
		/// <summary>Resolution of a file in pixels.</summary>
		[DataMember]
		public FileResolutions Resolution { get; set; }
		/// <summary>Resolution of a file if is was to have been downloaded.
		/// This is usually higher than allowed values from the database table.</summary>
		[DataMember]
		public FileResolutions LocalCacheResolution { get; set; }
		/// <summary>An ID of a content chapter holding this file.</summary>
		[DataMember]
		public int Id { get; set; }
		/// <summary>True if the media file is encrypted for security purposes.</summary>
		[DataMember]
		public bool Encrypted { get; set; }
		/// <summary>Duration of a media file in seconds.</summary>
		[DataMember]
		public int Duration { get; set; }
	}
}
