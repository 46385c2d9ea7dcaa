/*
 * Audio controller contract that narrows DataModel to AudioModel and adds volume and mute change
 * requests.
 */
using ElvaRia.PlayerComponent.Model;
namespace ElvaRia.PlayerComponent {
    public interface IAudioController : IDataController {
        new AudioModel DataModel { get; set; }
        void ChangeVolume(double newVolume);
        void ChangeMuteStatus(bool newMute);
    }
}
