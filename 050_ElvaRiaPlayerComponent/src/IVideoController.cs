/*
 * Video controller contract that narrows DataModel to VideoModel and adds play, pause and stop,
 * seeking to a position, moving to a clip by index, and duration changes.
 */
using ElvaRia.PlayerComponent.Model;
namespace ElvaRia.PlayerComponent {
    public interface IVideoController : IDataController {
        new VideoModel DataModel { get; set; }
        void NavigateToClip(int clipIndex);
        void Pause();
        void Play();
        void Stop();
        void SeekTo(long newPosition);
        void ChangeDuration(double newDuration);
    }
}
