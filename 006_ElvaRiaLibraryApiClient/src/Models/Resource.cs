/*
 * Describes one attached file: id, sort order, extension, title, file URL and name.
 */
namespace ElvaRia.Library.Api.Client.Models
{
  public class Resource
  {
    public string Id { get; set; }

    public int Order { get; set; }

    public string Ext { get; set; }

    public string Title { get; set; }

    public string FileUrl { get; set; }

    public string FileName { get; set; }
  }
}
