/*
 * View model holding the AddConainer flag, which starts out as true.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public class ProxyViewModel
    {
        public bool AddConainer { get; set; } = true;
    }
}
