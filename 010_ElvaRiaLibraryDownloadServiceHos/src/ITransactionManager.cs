using System.Collections.Generic;

namespace ElvaRia.Library.DownloadService.Host
{
    /// <summary>
    /// Push-To transactions of one product, polled from the online service: MediaStore and
    /// Workspace key them by asset id, Exchange by tracking code.
    /// </summary>
    public interface ITransactionManager
    {
        /// <summary>
        /// Runs the first poll and then polls every CheckInterval.
        /// </summary>
        void InitializeData();

        IEnumerable<RecordTransaction> GetTransactions();

        RecordTransaction GetTransaction(string assetId);

        RecordTransaction GetTransactionByTrackingCode(string trackingCode);

        void RemoveTransaction(string assetId);

        void RemoveTransactionByTrackingCode(string trackingCode);

        /// <summary>
        /// Polls now instead of at the next interval.
        /// </summary>
        bool UpdateTransaction();

        T GetAssetDetails<T>(string assetId);

        T GetAssetDetailsByTrackingCode<T>(string trackingCode);
    }
}
