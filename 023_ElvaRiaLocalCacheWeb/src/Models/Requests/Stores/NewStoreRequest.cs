/*
 * Request body giving a path and a maximum size for a store.
 */
namespace ElvaRia.LocalCache.Web.Models.Requests.Stores
{
    public class NewStoreRequest
    {
        public string Path { get; set; }
        public long MaxSize { get; set; }
    }
}
