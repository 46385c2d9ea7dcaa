namespace CaptureAndConvert
{
    /// <summary>The ElvaRia program that drives a capture or conversion; it picks folders and profiles.</summary>
    public enum ApplicationSource
    {
        UI = 0,
        ActionCam,
        AvcM4a,
        Camtasia,
        DigitalVideoRecorder,
        DVR,
        DVRMultiStep,
        DVRPublisher,
        ElvaRia247Player,
        ElvaRiaDesktopCapture,
        ElvaRiaMulti,
        ElvaRiaUpload,
        Hamlet,
        LivecastStandard,
        MediaManager,
        PVR,
        RecordControl,
        RemoteStudio,
        SubtitleCreator,
        TILEarn,
        TranscodeManager,
        VideoEditor
    }

    public enum H264Encoder
    {
        DefaultAVC = 0,
        AdobeFlash,
        ElvaRia,
        Haali,
        Microsoft,
        X264
    }

    public enum MP4Profiles
    {
        High = 0,
        HDEncode,
        Mobile240,
        Mobile360,
        MobilePhone240LC,
        MobilePhone360LC,
        Classroom480,
        Classroom480LC,
        Classroom720,
        Headquarters720LC,
        Headquarters1080,
        Headquarters1080LC,
        MP4Profile_H264_IPOD_960x640_896k_2Chan
    }

    /// <summary>Windows Media profiles; 0 means none is set (039 treats a value above 0 as a choice).</summary>
    public enum WMVProfiles
    {
        WMVProfile_HD_VC1_5_Mbps = 1,
        WMVProfile_MBR_VC1_1_Mbps,
        WMVProfile_MBR_VC1_750_Kbps,
        WMVProfile_MBR_VC1_300_Kbps
    }

    public enum SubtitleEncodingType { UTF8 = 0 }

    public enum LiveStreamingModes { SkyPE = 0 }

    public enum LiveStreamingQuality { Regular = 0 }

    public enum TunerInput
    {
        TUNER = 0,
        Composite,
        ExternalComposite,
        VideoInputComposite,
        DVBT,
        ID1_DVBT,
        VideoInputDVBT,
        FreeviewAntenna,
        DVBS,
        DAB,
        DABT
    }

    /// <summary>Recording container of digital TV; the declaration order is the order capture files are searched.</summary>
    public enum DTTRecordFormat
    {
        dvrms = 0,
        ts,
        wtv,
        MPEG2_TRANSPORT
    }

    /// <summary>Container of a source or target file. Each name once: VB callers spell Avi/AVI, MP4/mp4, WMV/wmv.</summary>
    public enum VideoContainerType
    {
        Single = 0,
        Avi,
        WMV,
        MP4,
        MP3,
        MPEG,
        MPTS,
        m2ts,
        wtv,
        SAMI,
        KEYFRAME
    }

    /// <summary>Tuner models; their names are the tuners' display names.</summary>
    public enum CV_TUNER
    {
        DVBT_TUNER = 0,
        Colossus2
    }

    public enum AudioEncodingType
    {
        Undefined = 0,
        AudioNotSet,
        HD_AUDIO_RECORDING
    }
}
