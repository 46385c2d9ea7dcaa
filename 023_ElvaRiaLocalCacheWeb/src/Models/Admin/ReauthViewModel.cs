/*
 * Admin page model that adds only a Completed flag.
 */
namespace ElvaRia.LocalCache.Web.Models.Admin
{
    public class ReauthViewModel : AdminViewModel
    {
        public bool Completed { get; set; }
    }
}
