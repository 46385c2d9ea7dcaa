namespace ElvaRia.License
{
    /// <summary>
    /// Produces the content-library licences of one customer.
    /// </summary>
    public interface IContentLicenseBuilder
    {
        ContentLicense[] Build(int customId);
    }
}
