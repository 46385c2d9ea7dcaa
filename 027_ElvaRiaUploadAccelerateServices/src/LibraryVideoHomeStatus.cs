namespace ElvaRia.Data.Data.Enums
{
    /// <summary>
    /// The bits of CV_Videos.HomeStatus: synchronised with ElvaRia Online, cached locally, uploaded.
    /// </summary>
    [System.Flags]
    public enum LibraryVideoHomeStatus
    {
        None = 0,
        Synchronized = 1,
        Cached = 2,
        Uploaded = 4
    }
}
