// Stand-in for CoreAudioApis, the managed wrapper of the Windows Core Audio session API (audiopolicy.h):
// the IAudioSessionEvents callback interface, its state and disconnect-reason enums, and the event
// arguments that the player's session bridge hands on. There is no Core Audio here, so nothing calls it.
using System;
using System.Runtime.InteropServices;

namespace CoreAudioApis
{
    public enum AudioSessionState
    {
        AudioSessionStateInactive = 0,
        AudioSessionStateActive = 1,
        AudioSessionStateExpired = 2
    }

    public enum AudioSessionDisconnectReason
    {
        DisconnectReasonDeviceRemoval = 0,
        DisconnectReasonServerShutdown = 1,
        DisconnectReasonFormatChanged = 2,
        DisconnectReasonSessionLogoff = 3,
        DisconnectReasonSessionDisconnected = 4,
        DisconnectReasonExclusiveModeOverride = 5
    }

    [Guid("24918ACC-64B3-37C1-8CA9-74A66E9957A8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IAudioSessionEvents
    {
        [PreserveSig]
        int OnDisplayNameChanged([MarshalAs(UnmanagedType.LPWStr)] string NewDisplayName, Guid EventContext);
        [PreserveSig]
        int OnIconPathChanged([MarshalAs(UnmanagedType.LPWStr)] string NewIconPath, Guid EventContext);
        [PreserveSig]
        int OnSimpleVolumeChanged(float NewVolume, bool newMute, Guid EventContext);
        [PreserveSig]
        int OnChannelVolumeChanged(UInt32 ChannelCount, IntPtr NewChannelVolumeArray, UInt32 ChangedChannel, Guid EventContext);
        [PreserveSig]
        int OnGroupingParamChanged(Guid NewGroupingParam, Guid EventContext);
        [PreserveSig]
        int OnStateChanged(AudioSessionState NewState);
        [PreserveSig]
        int OnSessionDisconnected(AudioSessionDisconnectReason DisconnectReason);
    }

    /// <summary>The values of one audio-session callback.</summary>
    public class AudioSessionEventArgs : EventArgs
    {
        public string NewDisplayName { get; set; }
        public string NewIconPath { get; set; }
        public float NewVolume { get; set; }
        public bool NewMute { get; set; }
        public int ChannelCount { get; set; }
        public IntPtr NewChannelVolumeArray { get; set; }
        public int ChangedChannel { get; set; }
        public Guid NewGroupingParam { get; set; }
        public Guid EventContext { get; set; }
        public AudioSessionState NewState { get; set; }
        public AudioSessionDisconnectReason DisconnectReason { get; set; }
    }
}
