using System.Runtime.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>
	/// Enumeration of common resolutions for media files.
	/// </summary>
	[DataContract]
	public enum FileResolutions
	{
		/// <summary>No resolution yet; below every resolution.</summary>
		[EnumMember]
		None = -1,
		/// <summary>WMV at 300 pixels resolution.</summary>
		[EnumMember]
		WMV_300,
		/// <summary>MP4 at 240 pixels resolution.</summary>
		[EnumMember]
		MP4_240,
		/// <summary>MP4 at 360 pixels resolution.</summary>
		[EnumMember]
		MP4_360,
		/// <summary>MP4 at 480 pixels resolution.</summary>
		[EnumMember]
		MP4_480,
		/// <summary>MP4 at 720 pixels resolution.</summary>
		[EnumMember]
		MP4_720,
		/// <summary>MP4 at 1080 pixels resolution.</summary>
		[EnumMember]
		MP4_1080
	}
}
