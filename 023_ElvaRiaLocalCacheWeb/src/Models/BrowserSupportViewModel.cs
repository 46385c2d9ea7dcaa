namespace ElvaRia.LocalCache.Web.Models
{
    /// <summary>
    /// View model for the browser-not-supported page.
    /// ExternalLink holds an http address made of the local IP and port.
    /// </summary>
    public class BrowserSupportViewModel : BaseViewModel
    {
        /// <summary>
        /// Address to show the user for opening the server from another browser.
        /// </summary>
        public string ExternalLink { get; set; }
    }
}
