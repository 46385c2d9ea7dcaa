/*
 * Request body for a new store, with its path and an unsigned maximum size.
 */
namespace ElvaRia.LocalCache.Web.Models.Requests.Stores
{
    public class NewStoreRequest
    {
        public string Path { get; set; }
        public ulong MaxSize { get; set; }
    }
}
