/*
 * Request body carrying a new maximum store size as a signed long.
 */
namespace ElvaRia.LocalCache.Web.Models.Requests.Stores
{
    public class GrowStoreRequest
    {
        public long MaxSize { get; set; }
    }
}
