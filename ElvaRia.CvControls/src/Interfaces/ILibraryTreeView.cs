using System.Collections.Generic;

namespace ElvaRia.CvControls.Interfaces
{
	/// <summary>
	/// The library tree of the main program, offered as a service: a library item is addressed by its
	/// path from the root, e.g. a record followed by one of its chapters.
	/// </summary>
	public interface ILibraryTreeView
	{
		bool LibraryItemAvailable(List<LibraryObjectDetails> path);
		void SelectLibraryItem(List<LibraryObjectDetails> path);
	}

	public enum LibraryObjectTypes
	{
		Record,
		Chapter
	}

	/// <summary>One step of a library item path.</summary>
	public class LibraryObjectDetails
	{
		public LibraryObjectTypes ObjectType { get; set; }
		public int ObjectId { get; set; }
	}
}
