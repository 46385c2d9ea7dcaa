using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client
{
    public interface IMediaStoreApiClient
    {
        IEnumerable<MediaStorePurchaseTransaction> GetPurchaseTransactions(string customerId, string startTime, string endTime);

        bool IgnoreDownload(string transactionId, string ignoreValue);

        bool CommitDownload(string transactionId, string downloadValue);

        bool IsConnectionError();

        IEnumerable<PurchaseTransactionInfo> GetArchivedPurchaseTransactions(string customerId);

        List<TermUpdatePackage> GetTermUpdatePackages(string customerId, bool archived, string region, string licenseKey);

        List<TermUpdateAsset> GetTermUpdateAssets(string customerId, string packageId, bool archived);

        VideoAsset GetVideoAssetDetails(string trackingCode);
    }
}
