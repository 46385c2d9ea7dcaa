using System;
using System.Runtime.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>Types of report for synchronisation events.</summary>
	[DataContract]
	[Flags]
	public enum SyncReportTypes
	{
		/// <summary>
		/// Flags enum: a report combines one activity with an outcome, e.g. Upload | Success = 12.
		/// </summary>
		[EnumMember]
		None = 0,
		[EnumMember]
		Conversion = 1,
		[EnumMember]
		Archive = 2,
		[EnumMember]
		Upload = 4,
		/// <summary>
		/// Success and Fail are separate bits, so shown values can hold neither or both; test each
		/// with HasFlag.
		/// </summary>
		[EnumMember]
		Success = 8,
		[EnumMember]
		Fail = 16,
		/// <summary>
		/// A finished step of a chapter's sync; 027's LocalSyncReportManager counts only reports with
		/// this bit, as archived (Archive) or synchronised (Sync).
		/// </summary>
		[EnumMember]
		Operation = 32,
		[EnumMember]
		Sync = 64,
		[EnumMember]
		Available = Success,
		[EnumMember]
		Archived = Operation | Archive | Success,
		[EnumMember]
		ArchiveSuccess = Operation | Archive | Success,
		[EnumMember]
		ConvertSuccessfully = Operation | Conversion | Archive | Success,
		[EnumMember]
		UploadSuccessfully = Operation | Sync | Upload | Success,
		[EnumMember]
		VsmUploadSuccess = Operation | Sync | Upload | Success,
		[EnumMember]
		MediaFileConversionFailed = Conversion | Fail,
		[EnumMember]
		MediaFileConversionSucceeded = Conversion | Success,
		[EnumMember]
		video_detection__upload__failed = Upload | Fail,
		[EnumMember]
		video_detection__upload__completed = Upload | Success
	};

	/// <summary>
	/// Information about media files successfully uploaded to the CMS.
	/// </summary>
	[DataContract]
	public class SyncReport
	{
		/// <summary>Content chapter ID in tbl_content_chapter table.</summary>
		[DataMember]
		public int ChapterId { get; set; }
		/// <summary>Resolution of the media file that was uploaded.</summary>
		[DataMember]
		public FileResolutions Resolution { get; set; }
		/// <summary>Identifies whether the file was archived or just uploaded.</summary>
		[DataMember]
		public SyncReportTypes ReportType { get; set; }
		/// <summary>Any messages to be sent in the event.</summary>
		[DataMember]
		public string Message { get; set; }
	}
}
