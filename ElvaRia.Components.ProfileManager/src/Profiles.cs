namespace ElvaRia.Components.ProfileManager
{
    /// <summary>
    /// Conversion profiles. The numbers travel on command lines ("-profilevalue"), so members keep
    /// their values.
    /// </summary>
    public enum Profiles
    {
        DVD_PAL = 0,
        Livecast = 1,
        MP4 = 2,
        MP4_768K = 3,
        Mp4Video540p_30 = 4,
        Profile100 = 5,
        Profile200 = 6,
        Profile300 = 7
    }
}
