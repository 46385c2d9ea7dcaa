/*
 * Common page fields: the page title and whether the header logo is clickable.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public class BaseViewModel
    {
        public string PageTitle { get; set; }
        public bool LogoClickable { get; set; }
    }
}
