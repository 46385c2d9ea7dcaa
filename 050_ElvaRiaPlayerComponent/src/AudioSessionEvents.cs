/*
 * Turns the Core Audio session callback interface into ordinary .NET events. Each explicit
 * interface method packs its arguments into a new AudioSessionEventArgs and passes it to a
 * matching private raiser. The raiser fires the event only when a handler is attached, and the
 * method then returns 0. Handlers run synchronously on whatever thread makes the callback, before
 * the return value goes back.
 */
using System;
using System.Runtime.InteropServices;
using CoreAudioApis;

namespace ElvaRia.PlayerComponent
{
    /// <summary>
    /// Registered with an audio session as its event sink; the State property links it to a
    /// VolumeState.
    /// </summary>
    class AudioSessionEvents : IAudioSessionEvents
    {
        int IAudioSessionEvents.OnDisplayNameChanged(string NewDisplayName, Guid EventContext)
        {
            OnDisplayNameChanged(new AudioSessionEventArgs
            {
                NewDisplayName = NewDisplayName,
                EventContext = EventContext
            });
            // 0 is the COM S_OK result, returned whether or not any handler was attached.
            return 0;
        }

        int IAudioSessionEvents.OnIconPathChanged(string NewIconPath, Guid EventContext)
        {
            OnIconPathChanged(new AudioSessionEventArgs
            {
                NewIconPath = NewIconPath,
                EventContext = EventContext
            });
            return 0;
        }

        int IAudioSessionEvents.OnSimpleVolumeChanged(float NewVolume, bool newMute, Guid EventContext)
        {
            OnSimpleVolumeChanged(new AudioSessionEventArgs
            {
                NewVolume = NewVolume,
                NewMute = newMute,
                EventContext = EventContext
            });
            return 0;
        }

        int IAudioSessionEvents.OnChannelVolumeChanged(UInt32 ChannelCount, IntPtr NewChannelVolumeArray, UInt32 ChangedChannel, Guid EventContext)
        {
            // Both counts are narrowed from UInt32 to int. Only the pointer is passed on: the
            // per-channel float volumes it points to are not copied into managed memory here.
            OnChannelVolumeChanged(new AudioSessionEventArgs
            {
                ChannelCount = (int)ChannelCount,
                NewChannelVolumeArray = NewChannelVolumeArray,
                ChangedChannel = (int)ChangedChannel,
                EventContext = EventContext
            });
            return 0;
        }

        int IAudioSessionEvents.OnGroupingParamChanged(Guid NewGroupingParam, Guid EventContext)
        {
            OnGroupingParamChanged(new AudioSessionEventArgs
            {
                NewGroupingParam = NewGroupingParam,
                EventContext = EventContext
            });
            return 0;
        }

        int IAudioSessionEvents.OnStateChanged(AudioSessionState NewState)
        {
            // The state and disconnect callbacks carry no event context, so EventContext stays at
            // its default in these args.
            OnStateChanged(new AudioSessionEventArgs
            {
                NewState = NewState
            });
            return 0;
        }

        int IAudioSessionEvents.OnSessionDisconnected(AudioSessionDisconnectReason DisconnectReason)
        {
            OnSessionDisconnected(new AudioSessionEventArgs
            {
                DisconnectReason = DisconnectReason
            });
            return 0;
        }

        public event EventHandler<AudioSessionEventArgs> DisplayNameChanged;
        public event EventHandler<AudioSessionEventArgs> IconPathChanged;
        public event EventHandler<AudioSessionEventArgs> SimpleVolumeChanged;
        public event EventHandler<AudioSessionEventArgs> ChannelVolumeChanged;
        public event EventHandler<AudioSessionEventArgs> GroupingParamChanged;
        public event EventHandler<AudioSessionEventArgs> StateChanged;
        public event EventHandler<AudioSessionEventArgs> SessionDisconnected;

        /// <summary>
        /// Slot for the owning VolumeState; nothing in this class reads or writes it.
        /// </summary>
        public VolumeState State { get; set; }

       

        private void OnDisplayNameChanged(AudioSessionEventArgs e)
        {
            // Handlers execute inside the callback, so a slow handler delays the 0 result going
            // back to the caller.
            if (DisplayNameChanged != null)
            {
                DisplayNameChanged(this, e);
            }
        }

        private void OnIconPathChanged(AudioSessionEventArgs e)
        {
            if (IconPathChanged != null)
            {
                IconPathChanged(this, e);
            }
        }

        private void OnSimpleVolumeChanged(AudioSessionEventArgs e)
        {
            if (SimpleVolumeChanged != null)
            {
                SimpleVolumeChanged(this, e);
            }
        }

        private void OnChannelVolumeChanged(AudioSessionEventArgs e)
        {
            if (ChannelVolumeChanged != null)
            {
                ChannelVolumeChanged(this, e);
            }
        }

        private void OnGroupingParamChanged(AudioSessionEventArgs e)
        {
            if (GroupingParamChanged != null)
            {
                GroupingParamChanged(this, e);
            }
        }

        private void OnStateChanged(AudioSessionEventArgs e)
        {
            if (StateChanged != null)
            {
                StateChanged(this, e);
            }
        }

        private void OnSessionDisconnected(AudioSessionEventArgs e)
        {
            if (SessionDisconnected != null)
            {
                SessionDisconnected(this, e);
            }
        }
    }
}
