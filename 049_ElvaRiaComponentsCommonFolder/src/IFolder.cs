/*
 * Read-only contract exposing a folder's name, path and enabled flag.
 */
namespace ElvaRia.Components.CommonFolder
{
    public interface IFolder
    {
        string Name { get; }
        bool IsEnabled { get; }
        string Path { get; }
    }
}
