using System.Runtime.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>
	/// Enumeration of file search states while searching remote file locations.
	/// </summary>
	[DataContract]
	public enum RemoteFileSearchStates
	{
		/// <summary>No search requests.</summary>
		[EnumMember]
		None = 0,
		/// <summary>Search has not been started yet.</summary>
		[EnumMember]
		Unstarted,
		/// <summary>Search is in progress.</summary>
		[EnumMember]
		Searching,
		/// <summary>Search has been completed.</summary>
		[EnumMember]
		Completed,
		/// <summary>Search has been aborted due to an exception.</summary>
		[EnumMember]
		Aborted,
		/// <summary>Search has been cancelled by the client.</summary>
		[EnumMember]
		Cancelled
	}

	/// <summary>
	/// A report of a remote file search progress.
	/// </summary>
	[DataContract]
	public class RemoteFileSearchProgress
	{
		/// <summary>Current activity while searching for files.</summary>
		[DataMember]
		public string Activity { get; set; }

		/// <summary>Last search result.</summary>
		[DataMember]
		public LibraryOnlineFileInfo LastResult { get; set; }

		/// <summary>
		/// None means no search request was made, which is different from Unstarted.
		/// </summary>
		[DataMember]
		public RemoteFileSearchStates SearchState { get; set; }
	}
}
