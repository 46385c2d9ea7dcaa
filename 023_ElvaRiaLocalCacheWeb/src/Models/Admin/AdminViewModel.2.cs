/*
 * Base for admin pages: the logo is clickable, and the model tracks whether the user is logged in.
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
