/*
 * One row inside a LocalCacheInfoGroup; the constructor sets both its label and its text value.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public class LocalCacheInfoItem
    {
        public LocalCacheInfoItem(string label, string content)
        {
            Label = label;
            Content = content;
        }

        public string Label { get; set; }
        public string Content { get; set; }
    }
}
