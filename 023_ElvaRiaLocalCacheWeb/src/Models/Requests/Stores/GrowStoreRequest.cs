/*
 * Request body that carries a new maximum size for a store.
 */
namespace ElvaRia.LocalCache.Web.Models.Requests.Stores
{
    public class GrowStoreRequest
    {
        public long MaxSize { get; set; }
    }
}
