/*
 * Enumerates Normal, StretchImage and Zoom as size modes for an image list box.
 */
namespace ElvaRia.Wizard {
    public enum ImageListBoxSizeMode {
        Normal,
        StretchImage,
        Zoom
    }
}
