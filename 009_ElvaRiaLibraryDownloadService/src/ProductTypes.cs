namespace ElvaRia.Library.DownloadService
{
    /// <summary>
    /// Not a flags enum, so exactly one value applies; 0 stands for an unset type.
    /// </summary>
    public enum ProductTypes
    {
        Unknown = 0,
        MediaStore = 1,
        Exchange = 2,
        Workspace = 3
    }
}
