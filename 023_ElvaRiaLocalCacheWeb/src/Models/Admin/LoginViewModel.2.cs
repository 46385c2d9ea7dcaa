/*
 * Admin page model that adds an error message for a failed login.
 */
namespace ElvaRia.LocalCache.Web.Models.Admin
{
    public class LoginViewModel : AdminViewModel
    {
        public string LoginErrorMessage { get; set; }
    }
}
