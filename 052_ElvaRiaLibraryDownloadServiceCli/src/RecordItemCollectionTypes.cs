/*
 * Enumerates the collection kinds a record item can belong to, each with an explicit integer
 * value.
 */
namespace ElvaRia.Library.DownloadService.Client
{
	public enum RecordItemCollectionTypes : int
	{
		Unknown = 0,
		MediaStore = 1,
		Exchange = 2,
		GroupedNewRecordCollection = 3
	}
}
