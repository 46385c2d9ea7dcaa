/*
 * Request body carrying the path of a folder to create.
 */
namespace ElvaRia.LocalCache.Web.Models.Requests
{
    public class CreateFolderRequest
    {
        public string Path { get; set; }
    }
}
