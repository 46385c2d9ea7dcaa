/*
 * Event argument types for player notifications, all derived from PlayerEventArgs, which carries
 * no data. Most are plain property bags. The clip-selection args default their indexes to -1 for
 * no clip, and only subclasses or same-assembly code can set those indexes.
 * SelectedClipChangingEventArgs also exposes a public ContinueChanging flag that handlers may
 * clear; what clearing it does is left to the code that raises the event.
 */
using System;


namespace ElvaRia.PlayerComponent
{
    public class PlayerEventArgs : EventArgs
    {
        public PlayerEventArgs() { }
    }
    public class AudioVolumeChangedEventArgs : PlayerEventArgs {
        public AudioVolumeChangedEventArgs() { }
        public double Volume { get; set; }
    }

    public class PlayerDataProviderChanged : PlayerEventArgs
    {
        public PlayerDataProviderChanged() { }
        public IDataSourceProvider DataSource { get; set; }
    }

    public class PlayerMuteStatusChangedEventArgs : PlayerEventArgs
    {
        public PlayerMuteStatusChangedEventArgs() { }
        public bool Mute { get; set; }
    }

    public class PlayerPositionChangedEventArgs : PlayerEventArgs
    {
        public PlayerPositionChangedEventArgs() { }
        public long Position { get; set; }
    }

    public class PlayerStateChangedEventArgs : PlayerEventArgs
    {
        public PlayerStateChangedEventArgs() { }
        public PlayerWrappedState State { get; set; }
    }

    public class SelectedClipChangedEventArgs : PlayerEventArgs
    {
        public SelectedClipChangedEventArgs()
        {
            // -1 remains when the raiser assigns no index.
            this.SelectedClipIndex = -1;
        }

        public int SelectedClipIndex { get; protected internal set; }
    }

    public class SelectedClipChangingEventArgs : PlayerEventArgs
    {
        public SelectedClipChangingEventArgs()
        {
            // True by default, so the change goes ahead unless some handler sets it false.
            this.ContinueChanging = true;
            this.CurrentClipIndex = -1;
            this.NextClipIndex = -1;
        }

        public int CurrentClipIndex { get; protected internal set; }
        public int NextClipIndex { get; protected internal set; }
        public bool ContinueChanging { get; set; }
    }

    public class VideoDurationChangedEventArgs : PlayerEventArgs
    {
        public VideoDurationChangedEventArgs() { }
        public double Duration { get; set; }
    }
}
