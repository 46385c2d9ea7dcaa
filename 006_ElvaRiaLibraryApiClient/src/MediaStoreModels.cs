namespace ElvaRia.Library.Api.Client
{
    // Bodies of the media-store API and service replies; only deserialized, no member is read.
    public class MediaStorePurchaseTransaction
    {
    }

    public class PurchaseTransactionInfo
    {
    }

    public class TermUpdatePackage
    {
    }

    public class TermUpdateAsset
    {
    }

    public class VideoAsset
    {
    }

    public class MediaStoreCustomerInfo
    {
    }
}
