namespace ElvaRia.LocalCache.Web.Models
{
    /// <summary>
    /// ExternalLink holds an http address made of the local IP and port.
    /// </summary>
    public class BrowserSupportViewModel : BaseViewModel
    {
        public string ExternalLink { get; set; }
    }
}
