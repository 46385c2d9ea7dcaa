/*
 * Pairs a country office code with a library name; both values are set in the constructor, and
 * only subclasses can change them afterwards.
 */
namespace ElvaRia.License
{
    public class OfficeToLibraryBinding
    {
        public CountryOfficeCode OfficeId { get; protected set; }

        public string LibraryName { get; protected set; }

        public OfficeToLibraryBinding(CountryOfficeCode officeId, string libraryName)
        {
            OfficeId = officeId;
            LibraryName = libraryName;
        }
    }
}
