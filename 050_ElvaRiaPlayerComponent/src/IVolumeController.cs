/*
 * Sets a volume together with a VolumeState, and reads the VolumeState for a process id.
 */
namespace ElvaRia.PlayerComponent {
    public interface IVolumeController {
        void ChangeVolume(VolumeState state, float volume);
        VolumeState GetVolumeState(int processId);
    }
}
