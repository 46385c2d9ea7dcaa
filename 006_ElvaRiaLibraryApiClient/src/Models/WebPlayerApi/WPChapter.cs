/*
 * A web player chapter: id, title, checksum, duration, a subtitle string and its set of
 * resolutions, which stays null until set.
 */
namespace ElvaRia.Library.Api.Client.Models.WebPlayerApi
{
    public class WPChapter
    {
        public string Id { get; set; }
        public string Title { get; set; }
        public string Checksum { get; set; }
        public long Duration { get; set; }
        public string SubTitle { get; set; }
        public WPResolutions Resolutions { get; set; }
    }
}
