/*
 * View contract for anything that holds a settable audio controller.
 */
namespace ElvaRia.PlayerComponent {
    public interface IAudioView {
        IAudioController DataController { get; set; }
    }
}
