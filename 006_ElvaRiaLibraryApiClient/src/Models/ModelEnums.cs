namespace ElvaRia.Library.Api.Client.Models
{
    // States carried by the master data; deserialized from their numbers, no member is named.
    public enum OrganisationStatus
    {
    }

    public enum OrganisationType
    {
    }

    public enum ObjectStatus
    {
    }

    public enum VideoOrigin
    {
    }

    public enum CurationStatus
    {
    }
}
