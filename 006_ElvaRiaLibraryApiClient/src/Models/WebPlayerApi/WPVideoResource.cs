/*
 * Describes one web player resource file by id, extension, title, file name and URL.
 */
namespace ElvaRia.Library.Api.Client.Models.WebPlayerApi
{
    public class WPVideoResource
    {
        public string Id { get; set; }
        public string Ext { get; set; }
        public string Title { get; set; }
        
        public string FileName { get; set; }
        public string Url { get; set; }

    }
}
