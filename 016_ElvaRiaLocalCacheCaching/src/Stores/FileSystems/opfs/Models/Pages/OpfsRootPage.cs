/*
 * Fixes the root page size at Constants.RootPageSize; OpfsHeader is built on this base.
 */
using ElvaRia.LocalCache.Caching.Utils;

namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs.Models.Pages
{
    public abstract class OpfsRootPage : OpfsBasePage
    {
        public override int PageSize => Constants.RootPageSize;

        protected OpfsRootPage(uint pageId) : base(pageId)
        {
        }
    }
    
    
}
