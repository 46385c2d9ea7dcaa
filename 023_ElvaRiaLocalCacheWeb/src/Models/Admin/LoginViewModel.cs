/*
 * Admin page model that adds a login error message string.
 */
namespace ElvaRia.LocalCache.Web.Models.Admin
{
    public class LoginViewModel : AdminViewModel
    {
        public string LoginErrorMessage { get; set; }
    }
}
