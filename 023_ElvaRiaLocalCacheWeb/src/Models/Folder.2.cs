namespace ElvaRia.LocalCache.Web.Models
{
    /// <summary>
    /// Name and full path of one folder in the folder browser.
    /// </summary>
    public class Folder
    {
        public string Name { get; set; }
        public string Path { get; set; }
    }
}
