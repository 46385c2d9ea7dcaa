/*
 * Read-only view of an audio state: a mute flag and a volume level.
 */
namespace ElvaRia.PlayerComponent {
    public interface IAudioAttributes {
        bool Mute { get; }
        double Volume { get; }
    }
}
