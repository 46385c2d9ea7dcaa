namespace ElvaRia.Library.Api.Client
{
    /// <summary>
    /// Product named in a software-install log entry (SoftwareInstall.Product).
    /// </summary>
    public enum Product
    {
    }
}
