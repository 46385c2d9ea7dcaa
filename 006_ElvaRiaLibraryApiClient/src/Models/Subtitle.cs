/*
 * Locates a subtitle file by id and URL.
 */
namespace ElvaRia.Library.Api.Client.Models
{
    public class Subtitle
    {
        public string Id { get; set; }

        public string FileUrl { get; set; }
    }
}
