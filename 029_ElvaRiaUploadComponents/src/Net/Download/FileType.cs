/*
 * Downloadable file kinds, numbered from zero starting with Chapter.
 */
namespace ElvaRia.Upload.Components.Net.Download {
    public enum FileType {

        Chapter = 0,
        Subtitle,
        Resource
    }
}
