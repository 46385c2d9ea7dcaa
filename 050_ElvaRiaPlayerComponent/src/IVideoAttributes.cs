namespace ElvaRia.PlayerComponent {
    /// <summary>
    /// Values are distinct powers of two: 1, 2, 4; NotReady (0) has none of their bits.
    /// </summary>
    public enum PlayerWrappedState {
        NotReady = 0,
        Stopped = 1,
        Playing = 2,
        Paused = 4
    };
    public interface IVideoAttributes {
        PlayerWrappedState PlayerState { get; }
        double Duration { get; }
        long Position { get; }
    }
}
