namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    /// <summary>
    /// Base Page
    /// </summary>
    public abstract class OpfsBasePage : IOpfsPage
    {
        /// <summary>
        /// Size of the page
        /// </summary>
        public abstract int PageSize { get; }
        /// <summary>
        /// Page id of the Page
        /// </summary>
        public uint PageId { get; protected set; }

        /// <summary>
        /// Pages Bytes
        /// </summary>
        public abstract byte[] GetBytes();

        /// <summary>
        /// Root and data headers always pass 0 here. Chained pages pass the block they occupy.
        /// </summary>
        protected OpfsBasePage(uint pageId)
        {
            PageId = pageId;
        }
    }
}
