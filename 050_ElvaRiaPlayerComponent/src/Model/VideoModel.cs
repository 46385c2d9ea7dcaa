/*
 * Holds the playback state of a video player, namely the selected clip index, player state,
 * duration, position and a loaded flag, and raises an event whenever one of them actually changes.
 * The setters are protected internal, so code outside the assembly can only read the values. Each
 * setter compares first and stays silent when the value is unchanged. Clip selection is a two-step
 * handshake: SelectedClipChanging handlers may stop or redirect the change before
 * SelectedClipChanged fires. Reset returns every value to its idle state.
 */
using System;

namespace ElvaRia.PlayerComponent.Model
{
    public class VideoModel: DataModel, IVideoAttributes
    {

        #region Private fields

        /// <summary>
        /// The constructor starts clip index, duration and position at -1; Reset restores -1 for
        /// clip and position but 0 for duration.
        /// </summary>
        private int currentClipIndex;
        private PlayerWrappedState state;
        private double duration;
        private long position;
        private bool videoLoaded;

        #endregion Private fields

        #region class Constructor

        public VideoModel()
        {
            currentClipIndex = -1;
            state = PlayerWrappedState.NotReady;
            duration = -1;
            position = -1;
        }

        #endregion class Constructor

        #region implements IVideoAttributes Members

        public bool IsVideoLoaded
        {
            get { return videoLoaded; }
            protected internal set
            {
                videoLoaded = value;
            }
        }

        public int SelectedClipIndex
        {
            get { return currentClipIndex; }
            protected internal set
            {
                if (this.currentClipIndex != value)
                {
                    // Handlers receive the old and requested indexes and can stop the change
                    // through ContinueChanging or redirect it by changing NextClipIndex: moving
                    // from 2 to 5 with a handler that sets NextClipIndex to 3 stores 3 and reports
                    // 3 in SelectedClipChanged.
                    SelectedClipChangingEventArgs e = 
                        new SelectedClipChangingEventArgs() { CurrentClipIndex = currentClipIndex, NextClipIndex = value};
                    OnSelectedClipChanging(e);

                    if (e.ContinueChanging)
                    {
                        // Cleared before SelectedClipChanged, so a handler of that event can mark
                        // the new clip loaded through IsVideoLoaded; only then does the check
                        // below switch the player to Playing, otherwise the state is left as it
                        // was.
                        videoLoaded = false;
                        currentClipIndex = e.NextClipIndex;
                        OnSelectedClipChanged(new SelectedClipChangedEventArgs() { SelectedClipIndex = e.NextClipIndex });

                        if (this.videoLoaded)
                        {
                            this.PlayerState = PlayerWrappedState.Playing;
                        }
                    }
                }
            }
        }

        public PlayerWrappedState PlayerState
        {
            get { return state; }
            protected internal set
            {
                // Setting the current state again raises no event, so repeated Play or Pause
                // requests are silent.
                if(state != value)
                {
                    state = value;
                    OnPlayerStateChanged(new PlayerStateChangedEventArgs() { State = value });
                }
            }
        }

        public double Duration
        {
            get { return duration; }
            protected internal set 
            {
                if (duration != value)
                {
                    duration = value;
                    OnVideoDurationChanged(new VideoDurationChangedEventArgs() { Duration = value });
                }
            }
        }

        public long Position
        {
            get { return position; }
            protected internal set 
            {
                if (position != value)
                {
                    position = value;
                    OnPlayerPositionChanged(new PlayerPositionChangedEventArgs() { Position = value});
                }
            }
        }

        public event EventHandler<SelectedClipChangingEventArgs> SelectedClipChanging;
        public event EventHandler<SelectedClipChangedEventArgs> SelectedClipChanged;
        public event EventHandler<PlayerPositionChangedEventArgs> PlayerPositionChanged;
        public event EventHandler<PlayerStateChangedEventArgs> PlayerStateChanged;
        public event EventHandler<VideoDurationChangedEventArgs> VideoDurationChanged;

        #endregion implements IVideoAttributes Members

        #region protected class methods, provide for model state reset
        
        /// <summary>
        /// Values go through the properties first so listeners hear each change, then the fields
        /// are written directly so the idle values hold even where a property skipped or altered
        /// the change. For example, a SelectedClipChanging handler may refuse the move to -1, or a
        /// SelectedClipChanged handler may mark a video loaded so the setter switches to Playing;
        /// the later field writes still put -1 and NotReady back, raising no events.
        /// </summary>
        protected internal void Reset()
        {
            PlayerState = PlayerWrappedState.NotReady;
            Duration = 0;
            Position = -1;
            SelectedClipIndex = -1;

            state = PlayerWrappedState.NotReady;
            duration = 0;
            position = -1;
            currentClipIndex = -1;
        }

        #endregion protected class methods, provide for model state reset

        #region Protected on*** class methods

        /// <summary>
        /// Each On method raises its event only when there are subscribers; being virtual, a
        /// subclass can override them to react to the change or to suppress the event.
        /// </summary>
        protected virtual void OnSelectedClipChanging(SelectedClipChangingEventArgs e)
        {
            if (SelectedClipChanging != null)
            {
                SelectedClipChanging(this, e);
            }
        }

        protected virtual void OnSelectedClipChanged(SelectedClipChangedEventArgs e)
        {
            if (SelectedClipChanged != null)
            {
                SelectedClipChanged(this, e);
            }
        }

        protected virtual void OnPlayerPositionChanged(PlayerPositionChangedEventArgs e)
        {
            if (PlayerPositionChanged != null)
            {
                PlayerPositionChanged(this, e);
            }
        }

        protected virtual void OnPlayerStateChanged(PlayerStateChangedEventArgs e)
        {
            if (PlayerStateChanged != null)
            {
                PlayerStateChanged(this, e);
            }
        }

        protected virtual void OnVideoDurationChanged(VideoDurationChangedEventArgs e)
        {
            if (VideoDurationChanged != null)
            {
                VideoDurationChanged(this, e);
            }
        }


        #endregion Protected on*** class methods
    }
}
