/*
 * View contract for anything that holds a settable video controller.
 */
namespace ElvaRia.PlayerComponent {
    public interface IVideoView {
        IVideoController DataController { get; set; }
    }
}
