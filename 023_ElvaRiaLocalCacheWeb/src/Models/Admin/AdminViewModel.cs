/*
 * Base model for admin pages: the logo is clickable, and it carries IsLoggedIn.
 */
namespace ElvaRia.LocalCache.Web.Models.Admin
{
    public class AdminViewModel : BaseViewModel
    {
        public AdminViewModel()
        {
            LogoClickable = true;
        }
        
        public bool IsLoggedIn { get; set; }
    }
}
