/*
 * Holds one flag, AddConainer, which defaults to true.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public class ProxyViewModel
    {
        public bool AddConainer { get; set; } = true;
    }
}
