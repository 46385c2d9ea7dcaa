/*
 * Kinds of stored data, numbered from one, so zero is no member.
 */
namespace ElvaRia.Upload.Components.DataStore.Models {

    public enum DataStoreContext {
        Video = 1,
        Chapter,
        CoverImage,
        Subtitle,
        Resource,
        Application
    }
}
