namespace ElvaRia.Upload.Components.Controller.Database {
    /// <summary>
    /// No explicit values, so members are numbered by order; reordering changes stored values.
    /// The names after MP4_1080 are further locations of the callers; they carry their own values, and
    /// no name repeats a value, because ToString() of a location names the cache files.
    /// </summary>
    public enum DataLocations {
        WMV_300, MP4_240, MP4_360, MP4_480, MP4_720, MP4_1080,
        None = -1,
        ALL = 100, Normal, ORIGINAL, Jp, Primary, Library, Local, Sync, Low, Mid, High, HighPreferMid,
        Video_480, Video_720, Video_Source, Component_480, Component_720, Component_Source, NewZealand, Content, CvMp4
    }
}
