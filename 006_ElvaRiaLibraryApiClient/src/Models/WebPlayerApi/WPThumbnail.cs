/*
 * Holds just the small thumbnail URL for the web player.
 */
namespace ElvaRia.Library.Api.Client.Models.WebPlayerApi
{
    public class WPThumbnail
    {
        public string SmallThumbUrl { get; set; }
    }
}
