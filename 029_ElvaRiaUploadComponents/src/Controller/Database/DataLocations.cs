namespace ElvaRia.Upload.Components.Controller.Database {
    /// <summary>
    /// No explicit values, so members are numbered by order; reordering changes stored values.
    /// </summary>
    public enum DataLocations {
        WMV_300, MP4_240, MP4_360, MP4_480, MP4_720, MP4_1080
    }
}
