/*
 * Contract for objects exposing a settable NamedPipe entity.
 */
namespace ElvaRia.Upload.Components.IPC {
    public interface INamedPipeInfo {
        NamedPipe NamedPipeEntity { get; set; }
    }
}
