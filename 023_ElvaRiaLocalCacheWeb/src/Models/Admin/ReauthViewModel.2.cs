/*
 * Admin page model with a flag telling whether reauthentication is completed.
 */
namespace ElvaRia.LocalCache.Web.Models.Admin
{
    public class ReauthViewModel : AdminViewModel
    {
        public bool Completed { get; set; }
    }
}
