/*
 * Declares a builder that turns one customer into product licences.
 */
namespace ElvaRia.License
{
    public interface IProductLicenseBuilder
    {
        ProductLicense[] Build(CustomInfo customInfo);
    }
}
