/*
 * Contract for something holding a readable and writable message string.
 */
namespace ElvaRia.Upload.Components {
    public interface IDisplayer {
        string Message {
            get;
            set;
        }
    }
}
