namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    public interface IOpfsPage
    {
        /// <summary>
        /// Size in bytes of the array that GetBytes returns.
        /// </summary>
        int PageSize { get; }

        /// <summary>
        /// Unique ID of the page in the file.
        /// </summary>
        uint PageId { get; }

        /// <summary>
        /// Get the bytes of the implementing page object, to be used for file IO.
        /// </summary>
        /// <returns>Array of bytes the size of the typed page.</returns>
        byte[] GetBytes();
    }
}
