namespace ElvaRia.LocalCache.Web.Models
{
    /// <summary>
    /// Name and full path of one folder in the folder browser.
    /// Name is the last path segment and Path the full path, as filled by FolderFromDir.
    /// </summary>
    public class Folder
    {
        public string Name { get; set; }
        public string Path { get; set; }
    }
}
